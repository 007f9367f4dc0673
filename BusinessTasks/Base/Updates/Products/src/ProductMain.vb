' Saves one product record from the form's XML and then adjusts the tables that depend on it. An
' empty sRecordID inserts a new tdProducts row. Otherwise mbCheckUpdateValues validates the
' changed row before it is updated, and base unit and name changes are pushed into tdComponents
' and tdProductDesc. After either path, a txtOrigProductID node in the new values means the record
' copies an existing product, so child tables, stock settings, lock, valuation price and memo are
' cloned from that product through mCopyRecordset. Without that node, mbCheckProductUnit and
' mbCheckMainSupplier create any missing unit and supplier rows instead. Most failures add a
' translated message to oClientInfo.oErrors and return False.
Option Strict Off
Option Explicit On
Imports System
Imports System.Xml
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.Stock

''' <summary>
''' Handles saves for products through the IBaseUpdate interface; the only entry point is the
''' interface method gbBaseUpdate, and every other method here is a private helper it calls.
''' </summary>
Public Class ProductMain
    Implements wfIBaseUpdate.IBaseUpdate

#Region " Methods "
    ''' <summary>
    ''' Returns True when the save and all follow-up steps succeed. It sets oUpdate.bReload when
    ''' something was written or the revenue base changed, and it sets oUpdate.sNewRecordID after a
    ''' successful insert.
    ''' </summary>
    Private Function gbBaseUpdate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oUpdate As wfIBaseUpdate.BaseUpdateInfo) As Boolean Implements wfIBaseUpdate.IBaseUpdate.gbBaseUpdate
        Dim sMsg As String = ""
        Dim sExpr As String = ""

        Dim sInsFields As String = ""
        Dim sInsValues As String = ""

        ' sProductID starts as the incoming record ID and, on the insert path, is replaced by the
        ' newly allocated ID, so the code after the branch works on the saved product in both
        ' cases.
        Dim sProductID As String = oUpdate.sRecordID

        ' The uniqueness check runs before the insert/update decision, so it also runs for new
        ' records, where sProductID is still empty.
        If Not Sys.Main.Entities.gbCheckUnique(oClientInfo, "Products", sProductID, oUpdate.sXmlNewValues, sMsg) Then
            oClientInfo.oErrors.bAdd(0,
                                     sMsg,
                                     "",
                                     wfEnumErrorTypes.wfError, 0)
            Return False
        End If

        If sProductID <> "" Then ' Update
            ' The ID is passed through glCInt before the later steps concatenate it into several
            ' WHERE clauses and a raw SQL statement.
            sProductID = CStr(Sys.Tools.DataTypeFunctions.glCInt(sProductID))
            ' The business rules are checked before anything is written, so a rejected base unit
            ' or product type change leaves the row untouched.
            If mbCheckUpdateValues(oClientInfo, oUpdate, sMsg) = False Then
                oClientInfo.oErrors.bAdd(0,
                                         sMsg,
                                         "",
                                         wfEnumErrorTypes.wfError, 0)
                Return False
            End If
            ' Compares original and new XML against the tableproducts.xml table definition and
            ' returns the SET list in sExpr. sExpr may come back empty, and the following steps
            ' test for that case.
            If Sys.Main.TableDefFunctions.gbBuildUpdateExpression(oClientInfo,
                                                             oUpdate.sXmlOrigValues,
                                                             oUpdate.sXmlNewValues,
                                                             oUpdate.sAppPath & "/ie50/base/products/tableproducts.xml",
                                                             sExpr,
                                                             sMsg,
                                                             True, -1) = False Then
                ' The raw message from the expression builder is converted into the user-facing
                ' update error text for tdProducts before it is reported.
                sMsg = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(
                    oClientInfo, "tdProducts", sMsg)
                oClientInfo.oErrors.bAdd(0,
                                         sMsg,
                                         "",
                                         wfEnumErrorTypes.wfError, 0)
                Return False
            End If
            ' Änderungsdatum neu setzen
            If sExpr <> "" Then
                ' The change stamp is added only when the SET list has content, so a save with no
                ' field changes does not touch ChangeDate or ChangeUser.
                sExpr &= ", ChangeDate=" & Sys.Data.DataTools.gsDateTime2Sql(Now)
                sExpr &= ", ChangeUser=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                oUpdate.bReload = True
            End If
            If sExpr <> "" Then
                ' Exactly one row must change; any other count returns False without adding an
                ' entry to oErrors.
                If Sys.Data.DataMethods.glDBUpdate(oClientInfo, "tdProducts", sExpr, "ProductID=" & sProductID) <> 1 Then
                    Return False
                End If
            End If
            ' Checks whether any dimension assigned to this product has a dimension type flagged
            ' IsSerialNumber = -1. This runs even when no fields changed.
            Dim bIsSerialNumber As Boolean = Sys.Data.DataMethods.gbDBExists(oClientInfo, "IsSerialNumber", "tdProductDimensions Inner join tdDimensions on tdProductDimensions.DimensionID=tdDimensions.DimensionID inner join tdDimensionTypes ON tdDimensions.DimensionType=tdDimensionTypes.DimensionTypeID", "IsSerialNumber = -1 AND ProductID = " & sProductID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            If (bIsSerialNumber = True) Then
                ' For serial-number products, BaseDecimals is forced to 0 here, after the user's
                ' values were written, so this overrides whatever the form sent.
                If Sys.Data.DataMethods.glDBUpdate(oClientInfo, "tdProducts", "BaseDecimals=0", "ProductID=" & sProductID) <> 1 Then
                    Return False
                End If
            End If

            ' replace "old" base unit in tdComponents
            Dim sOrigBaseUnit As String = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboBaseUnit", "")
            ' The base unit can differ here only because mbCheckUpdateValues already allowed the
            ' change. The component rows of this product then take over the new unit. The updated
            ' row count is not checked, so a product with no components is fine.
            Dim sNewBaseUnit As String = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboBaseUnit", "")
            If sOrigBaseUnit <> sNewBaseUnit Then
                Sys.Data.DataMethods.glDBUpdate(oClientInfo, "tdComponents", "BaseUnit=" & Sys.Data.DataTools.gsStr2Sql(sNewBaseUnit), "ProductID=" & sProductID)
            End If
            ' Reads the internal language from the general properties, falling back to "D"; it
            ' selects which tdProductDesc row mirrors the product names.
            Dim sIEL As String = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D", 0, 0)

            ' Copies Name1 and Name2 from tdProducts into the description row for the internal
            ' language, using UPDATE ... FROM with an INNER JOIN. If that language row does not
            ' exist, nothing is updated.
            sExpr = "UPDATE tdProductDesc SET " &
                              "Name1=tdProducts.Name1, " &
                              "Name2=tdProducts.Name2 " &
                           " FROM tdProducts INNER JOIN tdProductDesc ON tdProducts.ProductID=tdProductDesc.ProductID" &
                              " WHERE(tdProductDesc.ProductID = " & sProductID & ") AND tdProductDesc.Language=" & Sys.Data.DataTools.gsStr2Sql(sIEL)
            Sys.Data.DataMethods.glDBExecute(oClientInfo, sExpr)
        Else

            ' Insert path: builds a parallel field list and value list from the new XML, using the
            ' same table definition file as the update path.
            If Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo,
                                                                  oUpdate.sXmlNewValues,
                                                                  oUpdate.sAppPath & "/ie50/base/products/tableproducts.xml",
                                                                  sInsFields, sInsValues,
                                                                  sMsg,
                                                                  True, -1) = False Then
                sMsg = wfIBaseUpdate.BaseUpdateData.gsGetUpdateErrorMessage(
                    oClientInfo, "tdProducts", sMsg)
                oClientInfo.oErrors.bAdd(0,
                                         sMsg,
                                         "",
                                         wfEnumErrorTypes.wfError, 0)
                Return False
            End If
            ' The creation stamps are appended only when the generated field list has content and
            ' does not already name the column (InStr returns 0 when the text is absent). This
            ' avoids a duplicate column in the INSERT.
            If sInsFields <> "" Then
                If Sys.Tools.StringFunctions.InStr(1, sInsFields, "CreationDate", True) = 0 Then
                    sInsFields &= ",CreationDate"
                    sInsValues &= "," & Sys.Data.DataTools.gsDateTime2Sql(Now)
                End If
                If Sys.Tools.StringFunctions.InStr(1, sInsFields, "CreationUser", True) = 0 Then
                    sInsFields &= ",CreationUser"
                    sInsValues &= "," & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                End If
                oUpdate.bReload = True
            End If

            If sInsFields <> "" Then
                ' A record ID is allocated only when there is something to insert. If there is
                ' nothing, no ID is used, sNewRecordID stays unset and sProductID remains empty
                ' for the steps below.
                sProductID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdProducts")
                ' ProductID is placed first in both lists, ahead of the generated fields. For
                ' example, ID 57 with fields "Name1,CreationDate" gives INSERT INTO
                ' tdProducts(ProductID,Name1,CreationDate) VALUES (57, ...).
                sExpr = "INSERT INTO tdProducts(ProductID," & sInsFields & ")" &
                    "VALUES (" & sProductID & "," & sInsValues & ")"
                ' Only a single inserted row counts as success; only then is the new ID passed
                ' back to the caller.
                If Sys.Data.DataMethods.glDBExecute(oClientInfo, sExpr) = 1 Then
                    oUpdate.sNewRecordID = sProductID
                Else
                    Return False
                End If
            End If
        End If
        ' Both XML snapshots are parsed again as documents only after the product row has been
        ' written, so a parse failure here returns False after the database change.
        Dim oDocNew As New Sys.Xml.XmlDocument
        Dim oDocOrig As New Sys.Xml.XmlDocument

        If oDocNew.loadXML(oUpdate.sXmlNewValues) = False Then
            sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductMain-1) !")
            oClientInfo.oErrors.bAdd(0,
                                     sMsg,
                                     "",
                                     wfEnumErrorTypes.wfError, 0)
            Return False
        End If

        If oDocOrig.loadXML(oUpdate.sXmlOrigValues) = False Then
            sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductMain-2)!")
            oClientInfo.oErrors.bAdd(0,
                                     sMsg,
                                     "",
                                     wfEnumErrorTypes.wfError, 0)
            Return False
        End If
        ' Revenue Base changed?
        Dim oNodeNew, oNodeOrig As Sys.Xml.XmlNode

        ' A change of revenue base requires a reload, but only when both snapshots contain the
        ' node; if it is missing from either one, the comparison is skipped.
        oNodeNew = oDocNew.selectSingleNode("//cboRevenueBase")
        oNodeOrig = oDocOrig.selectSingleNode("//cboRevenueBase")
        If (oNodeNew Is Nothing = False) And (oNodeOrig Is Nothing = False) Then
            If oNodeNew.text <> oNodeOrig.text Then
                oUpdate.bReload = True
            End If
        End If

        ' COPY CHILD DATA
        oNodeNew = oDocNew.selectSingleNode("//txtOrigProductID")
        ' The presence of txtOrigProductID marks this save as a copy of an existing product. Each
        ' mCopyRecordset call clones one child table from the original ID to sProductID. Calls
        ' with a key field name (ProductCostID, PriceID, DiscountID) get a fresh key per row.
        ' tdAttributeValues and tdDocumentReferences are limited by EntityID=2000 and TypeID=2,
        ' and tdProductStockInfo copies only the VariantID 0 rows with a fixed column list.
        If oNodeNew Is Nothing = False Then

            ' tdProductDimensions
            mCopyRecordset(oClientInfo,
                           "tdProductDimensions",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductCombinations
            mCopyRecordset(oClientInfo,
                           "tdProductCombinations",
                           "MainProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductCostTypes
            mCopyRecordset(oClientInfo,
                         "tdProductCostTypes",
                         "ProductID", "ProductCostID",
                         Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                         Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductCustomers
            mCopyRecordset(oClientInfo,
                           "tdProductCustomers",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductCustomerPrices
            mCopyRecordset(oClientInfo,
                           "tdProductCustomerPrices",
                           "ProductID", "PriceID",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductCustomerDiscounts
            mCopyRecordset(oClientInfo,
                           "tdProductCustomerDiscounts",
                           "ProductID", "DiscountID",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductCatalogProducts
            mCopyRecordset(oClientInfo,
                           "tdProductCatalogProducts",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductDesc
            mCopyRecordset(oClientInfo,
                           "tdProductDesc",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductSuppliers
            mCopyRecordset(oClientInfo,
                           "tdProductSuppliers",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductSupplierPrices
            mCopyRecordset(oClientInfo,
                           "tdProductSupplierPrices",
                           "ProductID", "PriceID",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")
            ' tdProductSupplierDiscounts
            mCopyRecordset(oClientInfo,
                           "tdProductSupplierDiscounts",
                           "ProductID", "DiscountID",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductUnits
            mCopyRecordset(oClientInfo,
                           "tdProductUnits",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdPriceListProducts
            mCopyRecordset(oClientInfo,
                           "tdPriceListProducts",
                           "ProductID", "PriceID",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdDiscountListProducts
            mCopyRecordset(oClientInfo,
                           "tdDiscountListProducts",
                           "ProductID", "DiscountID",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdAttributeValues
            mCopyRecordset(oClientInfo,
                           "tdAttributeValues",
                           "RecordID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), " AND EntityID=2000 ", "*")
            ' tdProductTaxes
            mCopyRecordset(oClientInfo,
                           "tdProductTaxes",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")
            ' tdBudgetSalesProducts
            mCopyRecordset(oClientInfo,
                           "tdBudgetSalesProducts",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdBudgetPurchaseProducts
            mCopyRecordset(oClientInfo,
                           "tdBudgetPurchaseProducts",
                           "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            ' tdProductProducts
            mCopyRecordset(oClientInfo,
                           "tdProductProducts",
                           "MainProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "")

            '  tdDocumentReferences
            mCopyRecordset(oClientInfo,
                           "tdDocumentReferences",
                           "ReferenceID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), " AND TypeID=2", "*")

            ' tdProductStockInfo
            mCopyRecordset(oClientInfo, "tdProductStockInfo", "ProductID", "",
                           Sys.Tools.DataTypeFunctions.glCInt(sProductID),
                           Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), " AND VariantID = 0", "ProductID,DivisionNr,CalcPurchasePrice,CalcPurchasePrice2,MainWarehouse")


            ' sExpr2 first selects the original product, because its stock settings are read from
            ' there; it is reassigned to the new ID before the write.
            Dim sExpr2 As String = "ProductID= " & Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text)
            ' The copy always starts with Stock=0; the remaining settings are appended only if the
            ' original row is found.
            Dim sExprStock As String = "Stock=0"

            Dim rsBase As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                          "StockUnit,DivisionDependency,StockWithDrawalType,StockWithDrawalProcedure,AllowNegative,LockTypes",
                                                          "tdProducts",
                                                          sExpr2, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            ' If the original product row is missing, no stock settings are copied and the lock
            ' step is skipped. The valuation steps below still run.
            If rsBase.EOF() = False Then
                sExprStock &= ",StockUnit=" & Sys.Data.DataTools.gsStr2Sql(rsBase.Item("StockUnit").sValue)
                sExprStock &= ",DivisionDependency=" & rsBase.Item("DivisionDependency").lValue
                sExprStock &= ",StockWithDrawalType=" & rsBase.Item("StockWithDrawalType").lValue
                sExprStock &= ",StockWithDrawalProcedure=" & rsBase.Item("StockWithDrawalProcedure").lValue
                sExprStock &= ",AllowNegative=" & rsBase.Item("AllowNegative").lValue
                sExprStock &= ",LockTypes=" & rsBase.Item("LockTypes").lValue
                sExpr2 = "ProductID= " & Sys.Tools.DataTypeFunctions.glCInt(sProductID)
                Sys.Data.DataMethods.glDBUpdate(oClientInfo, "tdProducts", sExprStock, sExpr2)
                ' A non-zero LockTypes value is looked up in tdProductLockTypes. Only a non-empty
                ' MovementExclusion leads to a lock, which is set on the new product with its
                ' product number as both ends of the range.
                If (rsBase.Item("LockTypes").lValue <> 0) Then
                    Dim sMovementExclusion As String = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdProductLockTypes", "LockID=" & rsBase.Item("LockTypes").lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
                    If (sMovementExclusion <> "") Then
                        Dim sProductNumber As String = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" & Sys.Tools.DataTypeFunctions.glCInt(sProductID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
                        ' glSetLock returning 0 is treated as failure; the recordset is closed
                        ' before the early return.
                        If (StockLock.StockLock.glSetLock(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sProductID), "Products", sMovementExclusion, 0, sProductNumber, sProductNumber, "*") = 0) Then
                            sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Artikelsperre")
                            oClientInfo.oErrors.bAdd(0,
                                                     sMsg,
                                                     "",
                                                     wfEnumErrorTypes.wfError, 0)
                            rsBase.Close()
                            Return False
                        End If
                    End If
                End If
            End If
            ' The normal close for the stock settings recordset, reached whether or not a row was
            ' found.
            rsBase.Close()

            Dim sSrcField As String = ""

            ' The copied product's RevenueBase picks which copied stock column becomes the
            ' valuation price: 5 maps to CalcPurchasePrice and 8 maps to CalcPurchasePrice2. Any
            ' other value, including the default 0, leaves sSrcField empty and skips the update.
            Dim lRevenueBase As Integer = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" & Sys.Tools.DataTypeFunctions.glCInt(sProductID), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            Select Case lRevenueBase
                Case 5
                    sSrcField = "CalcPurchasePrice"
                Case 8
                    sSrcField = "CalcPurchasePrice2"
            End Select
            If sSrcField <> "" Then
                sExprStock = "ValuationPrice = " & sSrcField
                sExpr2 = "ProductID= " & Sys.Tools.DataTypeFunctions.glCInt(sProductID)
                ' This updates every tdProductStockInfo row of the new product, not only division
                ' 0. The source column is read from the same row.
                Sys.Data.DataMethods.glDBUpdate(oClientInfo, "tdProductStockInfo", sExprStock, sExpr2)
            End If
            ' The product's own ValuationPrice is then taken from the division 0, variant 0 stock
            ' row. ISNULL makes it 0 when that row does not exist. The $1$ placeholder is replaced
            ' in both strings; for product 57, the filter becomes "ProductID=57".
            sExprStock = "ValuationPrice=ISNULL((select ValuationPrice from tdProductStockInfo where ProductID=$1$ AND DivisionNr = 0 AND VariantID=0),0)"
            sExpr2 = "ProductID=$1$"
            sExprStock = Sys.Tools.StringFunctions.Replace(sExprStock, "$1$", Sys.Tools.DataTypeFunctions.glCInt(sProductID), True)
            sExpr2 = Sys.Tools.StringFunctions.Replace(sExpr2, "$1$", Sys.Tools.DataTypeFunctions.glCInt(sProductID), True)
            ' This step must update exactly one row; otherwise a translated error is added and the
            ' method returns False.
            If Sys.Data.DataMethods.glDBUpdate(oClientInfo, "tdProducts", sExprStock, sExpr2) <> 1 Then
                sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim des Internen Wertes 2 - Datansatz kopieren!")
                oClientInfo.oErrors.bAdd(0,
                                         sMsg,
                                         "",
                                         wfEnumErrorTypes.wfError, 0)
                Return False
            End If
            ' tdProducts, member MemoText
            Dim sNewMemoText As String = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "MemoText", "tdProducts",
                                                                            "ProductID=" & Sys.Tools.DataTypeFunctions.glCInt(oNodeNew.text), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            ' The memo is read from the original product and written through gbUpdateMemo, not
            ' through the generic update expressions used above.
            Sys.Data.DataMethods.gbUpdateMemo(oClientInfo, "tdProducts", "MemoText", sNewMemoText, "ProductID=" & sProductID)

        Else ' Check Units

            Dim rs As Sys.Data.Recordset
            ' Non-copy path: reads the unit and supplier fields of the saved product so missing
            ' link rows can be created. This path runs for both updates and new inserts.
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                        "SalesUnit,SalesPriceUnit,ProductID,BaseUnit,BaseDecimals,MainSupplier,StockUnit,ProductionUnit",
                                                        "tdProducts",
                                                        "ProductID=" & sProductID,
                                                        "",
                                                        "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            ' Each of the four unit fields is checked separately. The Boolean results are not
            ' evaluated, so a failed insert here does not make the save fail; exceptions still
            ' propagate.
            mbCheckProductUnit(oClientInfo, rs, rs.Fields("SalesUnit").sValue)
            mbCheckProductUnit(oClientInfo, rs, rs.Fields("SalesPriceUnit").sValue)
            mbCheckProductUnit(oClientInfo, rs, rs.Fields("StockUnit").sValue)
            mbCheckProductUnit(oClientInfo, rs, rs.Fields("ProductionUnit").sValue)
            ' A main supplier link is ensured only when the column is not DBNull.
            ' mbCheckMainSupplier also ignores a supplier ID of 0.
            If Sys.Tools.DataTypeFunctions.IsDBNull(rs.Fields("MainSupplier").Value) = False Then
                mbCheckMainSupplier(oClientInfo, sProductID, rs.Fields("MainSupplier").lValue)
            End If
            rs.Close()
        End If
        Return True
    End Function

#Region " Methods "

    ''' <summary>
    ''' Makes sure a unit used by the product exists in tdProductUnits. It returns True without
    ''' writing when the unit is empty, equals the base unit, or already has a row. Otherwise it
    ''' inserts a row with conversion 1 and the product's BaseDecimals. For example, base unit "PCS"
    ''' with sales unit "BOX" and BaseDecimals 2 inserts (ProductID,'BOX',1,2).
    ''' </summary>
    Private Function mbCheckProductUnit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal rs As Sys.Data.Recordset, ByVal sUnit As String) As Boolean
        Try
            mbCheckProductUnit = True
            ' sUnit is already a String, so this DBNull test only guards the path; the
            ' empty-string test below is the one that normally applies.
            If Sys.Tools.DataTypeFunctions.IsDBNull(sUnit) Then Exit Function
            If sUnit = "" Then Exit Function
            If sUnit = rs.Fields("BaseUnit").sValue Then Exit Function
            If Sys.Data.DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits", "ProductID=" & rs.Fields("ProductID").lValue & " AND Unit=" & Sys.Data.DataTools.gsStr2Sql(sUnit), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB) Then
                Exit Function
            End If

            Dim sSQL As String

            sSQL = "INSERT INTO tdProductUnits(ProductID,Unit,UnitConversion,UnitDecimals)" &
                    " VALUES (" & rs.Fields("ProductID").lValue & "," &
                    Sys.Data.DataTools.gsStr2Sql(sUnit) & ",1," &
                    rs.Fields("BaseDecimals").lValue & ")"

            mbCheckProductUnit = (Sys.Data.DataMethods.glDBExecute(oClientInfo, sSQL) = 1)
        Catch ex As Exception
            mbCheckProductUnit = False
            Throw New Sys.Tools.wfAppException("mbCheckProductUnit:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the main supplier is also listed in tdProductSuppliers. It returns True when
    ''' either ID is 0 or the link already exists; otherwise it inserts the link and then returns
    ''' True regardless of the insert result.
    ''' </summary>
    Private Function mbCheckMainSupplier(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal lSupplierID As Integer) As Boolean
        Dim sCurrUnit As String, sSQL As String
        If lSupplierID = 0 Or lProductID = 0 Then Return True
        If Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductSuppliers", "ProductID=" & lProductID & " AND SupplierID=" & lSupplierID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB) Then
            Return True
        End If
        sCurrUnit = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdSuppliers", "SupplierID=" & lSupplierID, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
        ' The supplier's currency is used when set; otherwise the internal currency for the
        ' client's current period is used.
        If sCurrUnit = "" Then sCurrUnit = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod)
        ' Single quotes in the currency unit are doubled before it is embedded as a SQL string
        ' literal.
        sSQL = "INSERT INTO tdProductSuppliers(ProductID,SupplierID,CurrUnit)VALUES (" & lProductID & "," & lSupplierID & ",'" & Replace(sCurrUnit, "'", "''") & "')"
        Sys.Data.DataMethods.glDBExecute(oClientInfo, sSQL)
        mbCheckMainSupplier = True
    End Function

    ''' <summary>
    ''' Enforces two rules for changes to existing products and reports violations through the ByRef
    ''' sMsg. The caller adds that message to oErrors. The base unit may not change once the product
    ''' is used anywhere checked below. The product type may not change to a non-stock type while
    ''' stock rows exist.
    ''' </summary>
    Private Function mbCheckUpdateValues(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oUpdate As wfIBaseUpdate.BaseUpdateInfo, ByRef sMsg As String) As Boolean
        ' Check if non-changeable values are changed
        Dim bExits As Boolean
        Dim sQuery As String
        Dim lProductID As Integer = Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sRecordID)

        ' 1. Changing of BaseUnit
        Dim sOrigBaseUnit As String = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboBaseUnit", "")
        Dim sNewBaseUnit As String = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboBaseUnit", "")
        If sOrigBaseUnit <> sNewBaseUnit Then
            sQuery = "ProductID=" & lProductID
            ' The usage checks run in order and stop at the first hit: stock, sales order
            ' positions, purchase order positions, component positions of type 2 referencing the
            ' product, and production orders through their components.
            bExits = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdStockMain", sQuery, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            If bExits = False Then bExits = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdSalesOrderPos", sQuery, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            If bExits = False Then bExits = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPurchaseOrderPos", sQuery, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            If bExits = False Then bExits = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ReferenceKeyID", "tdComponentPos", "ReferenceKeyID=" & lProductID & " and ComponentPosTypeID=2", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            If bExits = False Then bExits = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductionOrders inner join tdComponents on tdProductionOrders.ComponentID = tdComponents.ComponentID", sQuery, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)

            If bExits = True Then
                sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Basismengeneinheit dieses Artikels kann nicht mehr geändert werden.")
                Return False
            End If
        End If

        ' 2. Changing of ProductType
        Dim sOrigProductType As String = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboProductType", "")
        Dim sNewProductType As String = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboProductType", "")

        If sOrigProductType <> sNewProductType Then
            ' If the new product type is not found, the default False treats it as a non-stock
            ' type, so the stock check still applies.
            Dim bNewStock As Boolean = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" & Sys.Tools.DataTypeFunctions.glCInt(sNewProductType), False, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
            If bNewStock = False Then
                sQuery = "ProductID=" & lProductID
                bExits = Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdStockMain", sQuery, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
                If bExits = True Then
                    sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Dieser Artikel hat Lagerbestand, die Änderung des Artikeltyps ist daher nicht möglich.")
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Copies all rows of sCopyTable that belong to lOrigProductID, together with any extra filter,
    ''' to lNewProductID. The rows are serialized to XML and inserted back through gbInsertFromXML.
    ''' sInsFields and sInsValues supply the values that replace the copied ones: the new product ID
    ''' and, when sPKField is given, the $RECORDID$ token for the key column. The method always
    ''' returns True.
    ''' </summary>
    Private Function mCopyRecordset(ByVal oClientInfo As Sys.Data.ClientInfo,
                                    ByVal sCopyTable As String,
                                    ByVal sProductField As String,
                                    ByVal sPKField As String,
                                    ByVal lNewProductID As Integer,
                                    ByVal lOrigProductID As Integer,
                                    ByVal sAddClause As String,
                                    Optional ByVal sFields As String = "*") As Boolean
        Dim oDoc As Sys.Xml.XmlDocument
        Dim sXmlData As String
        Dim rs As Sys.Data.Recordset

        Dim sResult As String = sProductField
        Dim sInsFields As String, sInsValues As String
        Dim sReplace As String = CStr(lNewProductID)
        ' For example, tdProductCustomerPrices with new ID 57 gives sInsFields "ProductID,PriceID"
        ' and sInsValues "57,$RECORDID$". Without a key field, only "ProductID" and "57" are
        ' passed.
        If sPKField <> "" Then
            sInsFields = sProductField & "," & sPKField
            sInsValues = sReplace & ",$RECORDID$"
            sResult = sResult & ";" & sPKField
            sReplace = sReplace & ";$RECORDID$"
        Else
            sInsFields = sProductField
            sInsValues = sReplace
        End If
        ' sAddClause is appended directly after the product filter, so it must be empty or begin
        ' with " AND ". sFields limits which source columns are read and therefore copied.
        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sFields, sCopyTable, sProductField & "=" & lOrigProductID & sAddClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDB)
        ' The recordset is turned into XML and closed before insertion, so reading and writing the
        ' same table do not overlap.
        sXmlData = Sys.Data.DataTools.gsRecordset2XmlCData(rs)
        rs.Close()
        oDoc = New Sys.Xml.XmlDocument
        oDoc.loadXML(sXmlData)
        Sys.Data.DataTools.gbInsertFromXML(oClientInfo, sCopyTable, oDoc.documentElement, sInsFields, sInsValues)
        Return True
    End Function

#End Region
#End Region
End Class
