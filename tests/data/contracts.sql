-- Contract data of the sales contract tests (part 003): a customer, a maintenance product, a
-- template order (type 93) with one position of 2 months at 50, a contract invoiced per calendar
-- month by invoices (type 94, counted in the sales values), and a cancellation rule of three months
-- before the contract end.
INSERT INTO tdCustomerGroups (CustomerGroupName, CustomerGroupTree) VALUES ('CT Standard', '9301.');
INSERT INTO tdCustomers (CustomerID, CustomerNumber, Matchcode, CustomerGroup, PriceType, CurrencyUnit, PaymentConditions, ShipmentCondition, DeliveryCondition, RepresentativeID, RepresentativeGroup) VALUES (9301, 'CT-1', 'Muster GmbH', 'CT Standard', 0, 'EUR', 3, 2, 2, 0, '');
INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1, Name2, BaseUnit, StockUnit, BaseDecimals, MainSupplier, ProductGroup, ProductType) VALUES (9311, 'CT-100', 'Wartung', 'Wartung', 'monatlich', 'Mon', 'Mon', 0, 0, '', 7);
INSERT INTO tdSalesOrderTypes (OrderType, OrderTypeDesc, StateOutput, PrintForms) VALUES (93, 'Vertrag', 0, '');
INSERT INTO tdSalesOrderTypes (OrderType, OrderTypeDesc, StateOutput, PrintForms) VALUES (94, 'Rechnung', 4, '931;932');
INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, OrderState, CustomerID, CustomerNumber, Matchcode, CustomerGroup, DivisionNr, BookingDate, ShipmentCondition, DeliveryCondition, PriceType, CurrUnit, RepresentativeID, RepresentativeGroup, HeaderText) VALUES (9300, 'CT-V1', 93, 1, 9301, 'CT-1', 'Muster GmbH', 'CT Standard', 0, '2026-01-01', 1, 1, 0, 'EUR', 0, '', 'Wartungsvertrag');
INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosNumber, PosType, ProductID, ProductNumber, Name1, VariantID, Quantity, QuantityDecimals, BaseQuantity, UnitConversion, Unit, Price, InternalTurnover) VALUES (9301, 9300, 1, 1, 9311, 'CT-100', 'Wartung', 0, 2, 0, 2, 1, 'Mon', 50, 100);
INSERT INTO tdSalesOrderPayments (PaymentID, OrderID, PaymentCondition) VALUES (9301, 9300, 1);
INSERT INTO tdSalesOrderContracts (ContractID, CustomerID, OrderID, ContractTypeName, StartDate, EndDate, PositionType, Active, PreserveCustomer, AddHeadText, IsCanceled, CancelID) VALUES (9301, 9301, 9300, 'CT Wartung', '2026-01-01', '2026-12-31', 2, -1, 0, 'Zeitraum $2 - $3', 0, 9301);
INSERT INTO tdSalesOrderContractTerms (TermID, IntervallValue, IntervallType, StandardIntervall, SplitOrders) VALUES (9301, 1, 2, -1, 0);
INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, ContractTermID, OrderType, DueDateFirst, BatchPrint, PrintQuantity) VALUES (9301, 9301, 9301, 94, 0, 0, 1);
INSERT INTO tdSalesOrderContractCancel (CancelID, CancelType, CancelIntervalls, CancelRangeTyp) VALUES (9301, 1, 3, 2);
-- A second contract of the same template whose invoices are printed in a batch.
INSERT INTO tdSalesOrderContracts (ContractID, CustomerID, OrderID, ContractTypeName, StartDate, EndDate, PositionType, Active, PreserveCustomer, AddHeadText, IsCanceled, CancelID) VALUES (9302, 9301, 9300, 'CT Druck', '2026-01-01', '2026-12-31', 2, -1, 0, '', 0, 0);
INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, ContractTermID, OrderType, DueDateFirst, BatchPrint, PrintQuantity) VALUES (9302, 9302, 9301, 94, 0, -1, 1);
-- A third contract whose interval factor and order rejection come from event handlers.
INSERT INTO tdSalesOrderContracts (ContractID, CustomerID, OrderID, ContractTypeName, StartDate, EndDate, PositionType, Active, PreserveCustomer, AddHeadText, IsCanceled, CancelID) VALUES (9303, 9301, 9300, 'CT Ereignis', '2026-01-01', '2026-12-31', 2, -1, 0, '', 0, 0);
INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, ContractTermID, OrderType, DueDateFirst, BatchPrint, PrintQuantity) VALUES (9303, 9303, 9301, 94, 0, 0, 1);
