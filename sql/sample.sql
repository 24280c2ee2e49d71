-- The few rows the README runs need: store 1, register 01, user demo.

-- the visible apps; their ExpirationDate and Licenses hold no licence, so both read as expired
INSERT INTO WebApps (AppID, AppName, isVisible, ExpirationDate, Licenses) VALUES (1, 'rpQuery', 1, 'none', 'none')
INSERT INTO WebApps (AppID, AppName, isVisible, ExpirationDate, Licenses) VALUES (2, 'rpBinPlacement', 1, 'none', 'none')
GO

-- settings read at start
INSERT INTO ini VALUES ('StoreName', 'Sample Store', 'Name of the store', 'General', 0, 0, 'AO')
INSERT INTO globalsetup VALUES ('DateFormat', 'MM/dd/yyyy', 'General')
GO

-- one user, employee type MGR, with rights to queries 1-3 and not to 4
INSERT INTO rpusers (usercode, employeetype) VALUES ('demo', 'MGR')
INSERT INTO security ([function], employee, rights, description) VALUES ('ShowCost', 'MGR', 'Allowed', 'Show costs')
INSERT INTO QuerySecurity (usercode, queryid, Rights) VALUES ('MGR', 1, 'A')
INSERT INTO QuerySecurity (usercode, queryid, Rights) VALUES ('MGR', 2, 'A')
INSERT INTO QuerySecurity (usercode, queryid, Rights) VALUES ('MGR', 3, 'A')
INSERT INTO QuerySecurity (usercode, queryid, Rights) VALUES ('MGR', 4, 'N')
GO

-- items the queries read
INSERT INTO rpiv (upc, storeid, unitcost, saleprice, lastupdate) VALUES ('100000000011', '1', 2.50, 4.99, '2026-01-15')
INSERT INTO rpiv (upc, storeid, unitcost, saleprice, lastupdate) VALUES ('100000000028', '1', 6.00, 9.99, '2026-06-01')
INSERT INTO rpiv (upc, storeid, unitcost, saleprice, lastupdate) VALUES ('200000000010', '1', 11.25, 19.99, '2026-11-20')
GO

-- queries: no parameters; a text and a date parameter; a temp table; one the user may not run
INSERT INTO rpqueries (QueryID, QueryName, Query, TempTable, AppendToQry, WebSuite)
VALUES (1, 'Apps', 'select AppID, AppName from WebApps', '', '', 1)
INSERT INTO rpqueries (QueryID, QueryName, Query, TempTable, AppendToQry, WebSuite)
VALUES (2, 'Items changed since', 'select upc, saleprice, lastupdate from rpiv where upc like ''/^UPC starts with^/%'' and lastupdate >= ''/^Changed since~D^/''', '', '', 1)
INSERT INTO rpqueries (QueryID, QueryName, Query, TempTable, AppendToQry, WebSuite)
VALUES (3, 'Bin list', 'select upc, storeid, saleprice into ##binlist from rpiv', '##binlist', 'order by upc', 1)
INSERT INTO rpqueries (QueryID, QueryName, Query, TempTable, AppendToQry, WebSuite)
VALUES (4, 'Unit costs', 'select upc, unitcost from rpiv', '', '', 1)
GO
