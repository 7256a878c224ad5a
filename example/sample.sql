-- Sample data for the example: the return of March 2015 (document 1) with two persons in annex 1,
-- one in annex 2, an INF1 row and rows in annexes 3 to 7; document 2 (April 2015) is empty.
INSERT INTO SAFOptions (UserID, Section, OptionKey, OptionValue) VALUES
   (0, 'Owner', 'GRCompany', '1'),
   (1, 'Wages', 'TSDExportType', 'TSDStandard'),
   (1, 'Wages', 'TSDFolder', '/tmp/tsdexp-group');
INSERT INTO GRCompany (ID, RegNo, Name, Country) VALUES
   (1, '10000001', 'Owner OU', 'EE'), (2, '40000002', 'Partner SIA', 'LV');
INSERT INTO EREmployee (ID, IdentityCode, FirstName, SurName) VALUES
   (1, '38001010001', 'Mari', 'Maasikas'), (2, '39002020002', 'Jaan', 'Tamm'), (3, '37003030003', 'Matti', 'Virtanen');
INSERT INTO WRPerson (ID, IDEREmployee, CountryCode, WorkLoad, ResidencePermitCntr) VALUES
   (1, 1, 'EE', 1, ''), (2, 2, 'EE', 1, ''), (3, 3, 'FI', 0.5, 'FI');
INSERT INTO WRIncome (ID, Code) VALUES (1, '10'), (2, '21');
INSERT INTO WROECD (ID, Code) VALUES (1, '120');
INSERT INTO WPTSD_15 (ID, DocDate, c110_Tm, c114_TmEj, c115_Sm, c116_Tk, c117_Kp) VALUES
   (1, '2015-03-31', 400, 0, 250, 40, 10), (2, '2015-04-30', 100, 0, 50, 10, 5);
INSERT INTO WPTSDL1_15 (IDWPTSD_15, IDWRPerson, IDWRIncome, c1030_Summa, c1040, c1060_Smvm, c1100_Sm, c1110_Kp, c1120_Tkvm, c1130_Tk, c1140_Ttk, c1160_620, c1170_Tm) VALUES
   (1, 1, 1, 1000, 1, 1000, 330, 20, 1000, 16, 8, 0, 200),
   (1, 1, 2, 500, 1, 500, 0, 0, 0, 0, 0, 50, 90),
   (1, 2, 1, 600, 0.5, 600, 198, 12, 600, 9.6, 4.8, 0, 110);
INSERT INTO WPTSDL2_15 (IDWPTSD_15, IDWRPerson, IDWROECD, c2040_Summa, c2070_Smvm, c2110_Sm, c2130_Tk, c2140_Ttk, c2160_TmMaar, c2170_Tm) VALUES
   (1, 3, 1, 800, 800, 264, 12.8, 6.4, 20, 160);
INSERT INTO WPTaxRetINF1_09 (ID, YearNum, MonthNum) VALUES (1, 2015, 3);
INSERT INTO WPTaxRetINF1Row_09 (IDWPTaxRetINF1_09, IDGRCompany, V3, V7, V8, V9) VALUES
   (1, 2, 'LV Latvia', '5', 1200, 300);
INSERT INTO WPTSDL3_15 (ID, IDWPTSD_15, c3000_VKasum) VALUES (1, 1, 100);
INSERT INTO WPTSDL3_2_15 (IDWPTSDL3_15, IDGRCompany, IDWRIncome, c3070_Kpv, c3120_Tulu) VALUES (1, 2, 1, '2015-03-05', 50);
INSERT INTO WPTSDL3_3_15 (IDWPTSDL3_15, IDGRCompany, Type, c3x03_Kpv, c3x04) VALUES (1, 2, 'A', '2015-03-06', 70);
INSERT INTO WPTSDL4_15 (IDWPTSD_15, c4000_ElKulu) VALUES (1, 10);
INSERT INTO WPTSDL5_15 (IDWPTSD_15, c5000_Ki, c5010_IKiKuu, c5020_IKiAasta) VALUES (1, 20, 3, 2015);
INSERT INTO WPTSDL6_15 (ID, IDWPTSD_15, c6000_TVahe) VALUES (1, 1, 30);
INSERT INTO WPTSDL6_140_15 (IDWPTSDL6_15, c6141_Kuu, c6142_Aasta, c6143_Summa) VALUES (1, 3, 2015, 15);
INSERT INTO WPTSDL6_200_15 (IDWPTSDL6_15, IDGRCompany, c6230_MSumma) VALUES (1, 2, 5);
INSERT INTO WPTSDL7_15 (ID, IDWPTSD_15, c7010_VmMaksust) VALUES (1, 1, 40);
INSERT INTO WPTSDL7_100_15 (IDWPTSDL7_15, IDGRCompany, IDWROECD, c7120_Kpv, c7130_VrSumma) VALUES (1, 2, 1, '2015-03-10', 11);
INSERT INTO WPTSDL7_200_15 (IDWPTSDL7_15, IDGRCompany, IDWROECD, c7220_Kpv, c7230_OsalusDiv) VALUES (1, 2, 1, '2015-03-11', 12);
INSERT INTO WRTSD_15 (ID, YearNum, MonthNum) VALUES (1, 2015, 3);
INSERT INTO WRTSDL7_400_15 (IDWRTSD_15, IDGRCompany, c7410_AyhSmYleVm) VALUES (1, 2, 13);
INSERT INTO WRTSDL7_500_15 (IDWRTSD_15, IDGRCompany, c7510_AyhSm) VALUES (1, 2, 14);
