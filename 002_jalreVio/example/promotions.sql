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
INSERT INTO PromotionListsHdr (id, listname, listcolumn, blackorwhite) VALUES (2, 'Snacks', 'mg', 'W')
INSERT INTO PromotionListsView (id, listcolumn, content) VALUES (2, 'mg', 'SNACKS')
-- the point-of-sale switches that the example reads from the settings
INSERT INTO ini VALUES ('UsePromotionsAdmin', 'Y', 'Item on-sale prices come through the promotions', 'Promotions', 0, 0, 'AO')
INSERT INTO ini VALUES ('CouponDisablesMixAndMatch', 'N', 'Couponed lines lose their automatic discounts', 'Promotions', 0, 0, 'AO')
GO
-- drinks: buy 2, get 1 free
INSERT INTO promotions (IsActive, Description, PromotionType, Priority, StartDate, EndDate, ListID, BogoBuyQty, BogoGetQty, BogoDiscountType, BogoDiscountFigure)
VALUES (1, 'Drinks: buy 2 get 1 free', 1, 1, '2000-01-01', '2100-12-31', 1, 2, 1, '%', 100)
-- members: 10% off the lines no other promotion took
INSERT INTO promotions (IsActive, Description, PromotionType, Priority, StartDate, EndDate, CustomerRequired, MembersOnly, TotalReceiptDiscountType, TotalReceiptDiscountFigure)
VALUES (1, 'Members: 10% off', 4, 2, '2000-01-01', '2100-12-31', 1, 1, '%', 10)
GO
-- snacks: 25% off, only when the cashier activates it (promotion 3); it comes first
INSERT INTO promotions (IsActive, Description, PromotionType, Priority, StartDate, EndDate, AskCashier, ListID, TotalReceiptDiscountType, TotalReceiptDiscountFigure)
VALUES (1, 'Cashier: 25% off snacks', 4, 0, '2000-01-01', '2100-12-31', 1, 2, '%', 25)
GO
