-- Items, a customer and two promotions for the point-of-sale example (002_jalreVio/example), store 1.
INSERT INTO rpproducts (productid, allowdiscount) VALUES ('COLA', 1)
INSERT INTO rpproducts (productid, allowdiscount) VALUES ('CHIPS', 1)
INSERT INTO rpproducts (productid, allowdiscount) VALUES ('WINE', 1)
INSERT INTO inventory (upc, storeid, productid, mg) VALUES ('100000000011', '1', 'COLA', 'DRINKS')
INSERT INTO inventory (upc, storeid, productid, mg) VALUES ('100000000028', '1', 'CHIPS', 'SNACKS')
INSERT INTO inventory (upc, storeid, productid, mg) VALUES ('200000000010', '1', 'WINE', 'DRINKS')
INSERT INTO rpcust (customerid, member, birthday, custclass) VALUES ('C100', 'Y', '1/1/1900', '')
INSERT INTO PromotionListsHdr (id, listname, listcolumn, blackorwhite) VALUES (1, 'Drinks', 'mg', 'W')
INSERT INTO PromotionListsView (id, listcolumn, content) VALUES (1, 'mg', 'DRINKS')
GO
-- drinks: buy 2, get 1 free
INSERT INTO promotions (IsActive, Description, PromotionType, Priority, StartDate, EndDate, ListID, BogoBuyQty, BogoGetQty, BogoDiscountType, BogoDiscountFigure)
VALUES (1, 'Drinks: buy 2 get 1 free', 1, 1, '2000-01-01', '2100-12-31', 1, 2, 1, '%', 100)
-- members: 10% off the lines no other promotion took
INSERT INTO promotions (IsActive, Description, PromotionType, Priority, StartDate, EndDate, CustomerRequired, MembersOnly, TotalReceiptDiscountType, TotalReceiptDiscountFigure)
VALUES (1, 'Members: 10% off', 4, 2, '2000-01-01', '2100-12-31', 1, 1, '%', 10)
GO
