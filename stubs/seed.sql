-- Seed data for the SQL Server stand-in (SQLite SQL): a July-June company, FY2020-FY2032,
-- three regions, four brands, monthly sales from July 2021 to November 2026, users and a season.
INSERT INTO mstCompany VALUES (1, 'TelviLor Wines', '07', '06');
WITH RECURSIVE m(d) AS (SELECT '2019-07-01' UNION ALL SELECT date(d, '+1 month') FROM m WHERE d < '2032-06-01')
INSERT INTO mstPeriod SELECT strftime('%Y%m', d), CAST(strftime('%Y', d) AS int) + (CAST(strftime('%m', d) AS int) >= 7),
  CASE CAST(strftime('%m', d) AS int) WHEN 1 THEN 'January' WHEN 2 THEN 'February' WHEN 3 THEN 'March' WHEN 4 THEN 'April'
    WHEN 5 THEN 'May' WHEN 6 THEN 'June' WHEN 7 THEN 'July' WHEN 8 THEN 'August' WHEN 9 THEN 'September'
    WHEN 10 THEN 'October' WHEN 11 THEN 'November' ELSE 'December' END,
  (CAST(strftime('%m', d) AS int) + 5) % 12 + 1, ((CAST(strftime('%m', d) AS int) + 5) % 12) / 3 + 1 FROM m;
INSERT INTO mstPrincipal (strPrincipal) VALUES ('Vinolux Estates'), ('Northwind Spirits');
INSERT INTO mstBrandManager (strBrandManager) VALUES ('Ann Carter'), ('Ben Hale');
INSERT INTO mstGroupingDaily (strGroupingDaily) VALUES ('Principal'), ('Focus');
INSERT INTO mstBrand (strBrand, refPrincipalID, refBrandManagerID, refGroupingDailyID, blnActive, strFYStart, strFYEnd) VALUES
  ('Cape Red', 1, 1, 1, 1, 'Jul', 'Jun'), ('Cape White', 1, 2, 1, 1, 'Jul', 'Jun'),
  ('Harbour Gin', 2, 2, 2, 1, 'Jul', 'Jun'), ('Old Reserve', 2, 1, 2, 0, 'Jul', 'Jun');
INSERT INTO mstBranch (strBranch, strRegionDesc2, strRegionOrder) VALUES ('Port', 'Coastal', '1'), ('Midlands', 'Inland', '2'), ('Highveld', 'Northern', '3');
INSERT INTO mstCustomer VALUES ('HIST01', 1), ('C1001', 1), ('C1002', 1), ('HIST02', 2), ('C2001', 2), ('C2002', 2), ('HIST03', 3), ('C3001', 3), ('C3002', 3);
INSERT INTO dwdCustomer SELECT strCustomerNo, CASE WHEN strCustomerNo LIKE 'HIST%' THEN 'History ' ELSE 'Trader ' END || strCustomerNo, strRegionDesc2, strRegionOrder
  FROM mstCustomer INNER JOIN mstBranch ON refBranchID = BranchID;
INSERT INTO dwdProduct VALUES ('CR075A', 'Cape Red 750 A', 1, 1, 750, 6), ('CR075B', 'Cape Red 750 B', 1, 1, 750, 6), ('CR075F', 'Cape Red 750 QF', 1, 1, 750, 6),
  ('CR150A', 'Cape Red 1500', 1, 1, 1500, 6), ('CR150F', 'Cape Red 1500 QF', 1, 1, 1500, 6),
  ('CW075A', 'Cape White 750', 2, 1, 750, 12), ('CW075F', 'Cape White 750 QF', 2, 1, 750, 12), ('CW300A', 'Cape White 3000', 2, 2, 3000, 4),
  ('HG070A', 'Harbour Gin 700', 3, 1, 700, 6), ('HG070F', 'Harbour Gin 700 QF', 3, 1, 700, 6), ('HG070S', 'Harbour Gin sample', 3, 0, 700, 1),
  ('OR075A', 'Old Reserve 750', 4, 1, 750, 6), ('OR075F', 'Old Reserve 750 QF', 4, 1, 750, 6);
INSERT INTO dwfSales SELECT strPeriod, strCustomerNo, strProdCode,
  ROUND((40 + (intFiscalMonth * 7) % 11 * 3 + (intFiscalYear - 2022) * 4) * (1 + length(strCustomerNo) % 3 * 0.25 + substr(strCustomerNo, 2, 1) * 0.1) * (intSize / 750.0), 4)
  FROM mstPeriod, dwdCustomer, dwdProduct
  WHERE strPeriod BETWEEN '202107' AND '202611' AND strCustomerNo NOT LIKE 'HIST%' AND strProdCode NOT LIKE '%F';
INSERT INTO stkProductPeriod SELECT strPeriod, substr(strProdCode, 1, 5), 0 FROM mstPeriod, dwdProduct WHERE strProdCode LIKE '%F' AND intFiscalYear BETWEEN 2026 AND 2029;
INSERT INTO mstUserGroupForecast (strUserGroup, blnView, blnEdit, blnSpecial) VALUES ('Dev', 1, 1, 1), ('RSM', 1, 1, 0), ('Guest', 0, 0, 0);
INSERT INTO mstUser (strUserName, strDomainLogin, refUserGroupForecastID, strRegion) VALUES ('Dana Dev', 'DEV', 1, 'Coastal'), ('Ravi Reddy', 'RSM', 2, 'Inland'), ('Gail Guest', 'GUEST', 3, '');
INSERT INTO mstUserBrand VALUES (2, 1), (2, 2);
INSERT INTO mstOpenSeason (refBrandID, strDateStart, strDateEnd, strLastUser, strLastEdit)
  VALUES (0, strftime('%Y%m%d', 'now', '-1 month'), strftime('%Y%m%d', 'now', '+1 year'), 'Dana Dev', strftime('%Y%m%d%H%M', 'now'));
INSERT INTO dwfQFPlan SELECT strPeriod, 1, strCustomerNo, 300 + intFiscalMonth * 10, 'Dana Dev', '202606011200'
  FROM mstPeriod, dwdCustomer WHERE intFiscalYear = 2027 AND strCustomerNo LIKE 'HIST%';
INSERT INTO dwfQFPlan SELECT strPeriod, 2, strCustomerNo, 500, 'Dana Dev', '202606011200' FROM dwfQFPlan WHERE refBrandID = 1;
INSERT INTO dwfQFAdjustment SELECT strPeriod, refBrandID, strCustomerNo, dblQF, 0, CASE WHEN strPeriod = '202607' THEN 'Promotion in July' ELSE '' END,
  'New Record from PLANNING - 1 Jun 2026 12:00 - Dana Dev', strLastUser, dtStamp FROM dwfQFPlan WHERE refBrandID = 1;
