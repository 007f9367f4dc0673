' Creates, copies, resizes, re-states, closes and deletes production (PPS) orders, and holds the
' shared helpers for PPS settings, order trees, component lookups and scrap factors. The three
' methods that insert orders follow one path. They fill defaults into the parameter object, raise
' a before event, open a transaction and build an INSERT into tdPPSOrders from numbered
' placeholders plus columns taken from a component, a base order or the caller's parameters. They
' then reload the order, build its positions, write the start state for a manual start, and raise
' an after event before committing. Settings are read through gsGetPPSProperty, where entries put
' into the session cache by gbCachePPSProperty take precedence over the tdPPSGeneralProperties
' table, so caching done by the create methods shapes later reads in the same session. Deletion
' and gsGetPPSSubClause both rely on mbGetAllPPSOrder, which walks the sub-order tree through
' ParentPPSOrderID.
Option Strict On
Option Explicit On 

Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums
Imports dorrador.BusinessTasks.Purchase.PurchasePrices
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Stock.StockReservation
Imports dorrador.BusinessTasks.Stock.StockMain
Imports dorrador.BusinessTasks.Stock.StockMovement
Imports dorrador.BusinessTasks.Stock.StockVariants
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.BaseNumberFormat
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions

''' -----------------------------------------------------------------------------
''' <summary>
''' Enthält Funktionen zur Bearbeitung von Produktionsaufträgen
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class PPSOrderFunctions

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Erzeugen eines PPS Auftrages
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lComponentID"></param>
    ''' <param name="cQuantity"></param>
    ''' <param name="sUnit"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function glCreatePPSOrder(ByVal oclientinfo As ClientInfo, _
                                            ByVal lComponentID As Integer, _
                                            ByVal cQuantity As Decimal, _
                                            ByVal sUnit As String) As Integer
        ' Shortest overload: no main order, so lMainPPSOrderID is 0, and every further option
        ' takes its default through the next overloads in the chain.
        Return glCreatePPSOrder(oclientinfo, lComponentID, cQuantity, sUnit, 0)
    End Function

    Public Shared Function glCreatePPSOrder(ByVal oclientinfo As ClientInfo, _
                                            ByVal lComponentID As Integer, _
                                            ByVal cQuantity As Decimal, _
                                            ByVal sUnit As String, _
                                            ByVal lMainPPSOrderID As Integer) As Integer
        ' Defaults to a manual start, so a start state is written and a real order number is
        ' drawn. It passes no extra parameters; the full overload replaces a Nothing oAddParams
        ' with an empty object.
        Return glCreatePPSOrder(oclientinfo, lComponentID, cQuantity, sUnit, lMainPPSOrderID, False, Nothing)
    End Function

    Public Shared Function glCreatePPSOrder(ByVal oclientinfo As ClientInfo, _
                                            ByVal lComponentID As Integer, _
                                            ByVal cQuantity As Decimal, _
                                            ByVal sUnit As String, _
                                            ByVal lMainPPSOrderID As Integer, _
                                            ByVal bSetNoStartState As Boolean, _
                                            ByVal oAddParams As DynamicObject) As Integer
        ' Passes no main order and no parent position, so MainPPSOrderID and OrderSubLevel are
        ' stored as 0 and OrderPosPrefix as an empty text.
        Return glCreatePPSOrder(oclientinfo, lComponentID, cQuantity, sUnit, lMainPPSOrderID, bSetNoStartState, oAddParams, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Returns the new PPSOrderID, or 0 on any failure. A veto by the before event returns 0 before
    ''' the transaction exists, while every later failure rolls back and adds a translated message
    ''' to oErrors. The lMainPPSOrderID argument is written into the ParentPPSOrderID column,
    ''' whereas the MainPPSOrderID and OrderSubLevel columns are taken from oMainPPSOrder.
    ''' </summary>
    Public Shared Function glCreatePPSOrder(ByVal oclientinfo As ClientInfo, _
                                            ByVal lComponentID As Integer, _
                                            ByVal cQuantity As Decimal, _
                                            ByVal sUnit As String, _
                                            ByVal lMainPPSOrderID As Integer, _
                                            ByVal bSetNoStartState As Boolean, _
                                            ByVal oAddParams As DynamicObject, _
                                            ByVal oMainPPSOrder As PPSOrder, _
                                            ByVal oPPSParentPos As PPSOrderPos) As Integer

        ''' --------------------------------------------------------------
        ''' Funktionsname	:	glCreatePPSOrder()
        ''' 
        ''' Funktion		:	Erzeugen eines PPS Auftrags
        ''' 
        ''' Parameter		:	ClientInfo				:	(In) wfClientInfo-Klasse des Clients
        '''				:	lComponentID		:	In	:	ID der Stückliste, 
        '''				:	cQuantity				:	In	:	Menge von lComponentID (die Menge muss passende Dezimalstellen haben).
        '''				:	sUnit					:	In	:	Einheit von cQuantity
        ''' 
        ''' Rückgabewert	:	ID des PPS Auftrags, sonst 0.
        ''' --------------------------------------------------------------

        Dim oPPSOrder As New PPSOrder
        Dim lPPSOrderID As Integer
        ' Single tdComponents row for lComponentID. It supplies the default column values and,
        ' through its ProductID, the product used by every lookup after the field loop.
        Dim oComponentRecordset As Recordset
        Dim oMovement As DynamicObject
        Dim oProperty As DynamicObjectProperty
        ' Parsed form of the PosParams string; used only to cache each of its entries under its
        ' own key.
        Dim oPosDynObject As New DynamicObject
        ' Column list and value list of the INSERT. Both must always grow in the same order, one
        ' name for each value, or the statement no longer lines up.
        Dim sFieldNames As String
        Dim sSQLValues As String
        Dim oFld As Field
        Dim sCurrentValue As String
        Dim sCurrentField As String
        ' Base-unit quantity from the first conversion; used only to compute the ScrapQuantity
        ' column further down.
        Dim cTotalQuantity As Decimal
        ' Filled inside the field loop from the component's ProductID. The warehouse, the base
        ' decimals and the unit row are all looked up with it afterwards, so the loop has to run
        ' before those steps.
        Dim lProductID As Integer
        ' Taken from oAddParams when a ScrapProductID parameter exists, otherwise from the
        ' component. A nonzero value switches on the scrap columns appended after the loop.
        Dim lScrapProductID As Integer
        ' Holds the AddScrapQuantity setting; compared with wfTrue to decide whether the scrap
        ' percentage is folded into cQuantity.
        Dim g_param_lAddScrapQuantity As Integer

        oProperty = New DynamicObjectProperty
        oMovement = New DynamicObject

        Try
            ''----------------------------------------------------
            ''---
            ''--- Deklaration
            ''---
            ''----------------------------------------------------

            Dim oUnitRecordset As Recordset

            ' True when the current column was filled from oAddParams; when False, the loop falls
            ' back to the component's value for the same column.
            Dim bValueSet As Boolean
            ' Quantity in the product's base unit. It is also the quantity passed on to position
            ' creation and to the start state.
            Dim cResultQuantity As Decimal
            ' Read once for the quantity add-on and then reset to 0. The loop may set it again
            ' from the component when no ScrapPercentage parameter is given, and only a nonzero
            ' value at that point produces a ScrapQuantity column.
            Dim cScrapPercentage As Decimal
            Dim lBaseDecimals As Integer
            Dim cScrapQuantity As Decimal
            ' Reused: first the receiving warehouse of the product for $13$, later the warehouse
            ' of the scrap product for ScrapWarehouseID.
            Dim lWarehouseIn As Integer

            Dim sErrMessage As String
            Dim sSQL As String
            Dim iState As Integer
            Dim sScrapUnit As String

            ' prüfen ob PlanningType-Eigenschaft vorhanden ist
            If oAddParams Is Nothing Then oAddParams = New DynamicObject
            ' Only missing keys are filled, so a caller's own PlanningType always wins over
            ' DefaultPlanningType; the same pattern repeats for the reduce-quantity and
            ' keep-together keys. When the caller passed an object, the defaults are written into
            ' that same object, so the caller sees them afterwards.
            If Not oAddParams.bPropExists("PlanningType") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("PlanningType") = glGetPPSProperty(oclientinfo, "DefaultPlanningType")
            End If


            ' prüfen ob ReduceQuantityTypeStandardComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("ReduceQuantityTypeStandardComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("ReduceQuantityTypeStandardComponents") = glGetPPSProperty(oclientinfo, "DefaultReduceQuantityTypeStandardComponents")
            End If

            ' prüfen ob ReduceQuantityTypeChangedComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("ReduceQuantityTypeChangedComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("ReduceQuantityTypeChangedComponents") = glGetPPSProperty(oclientinfo, "DefaultReduceQuantityTypeChangedComponents")
            End If

            ' Puts the chosen values into the session cache, so any later gsGetPPSProperty call in
            ' this session returns them instead of the table value.
            gbCachePPSProperty(oclientinfo, "ReduceQuantityTypeStandardComponents", oAddParams.sProp("ReduceQuantityTypeStandardComponents", ""))
            gbCachePPSProperty(oclientinfo, "ReduceQuantityTypeChangedComponents", oAddParams.sProp("ReduceQuantityTypeChangedComponents", ""))


            ' prüfen ob KeepTogetherStandardComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("KeepTogetherStandardComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("KeepTogetherStandardComponents") = glGetPPSProperty(oclientinfo, "DefaultKeepTogetherStandardComponents")
            End If

            ' prüfen ob KeepTogetherChangedComponents -Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("KeepTogetherChangedComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("KeepTogetherChangedComponents") = glGetPPSProperty(oclientinfo, "DefaultKeepTogetherChangedComponents")
            End If

            ' Same caching for the keep-together pair. Nothing in this method removes these cache
            ' entries again, so they stay in place after the call returns, whether it succeeds or
            ' not.
            gbCachePPSProperty(oclientinfo, "KeepTogetherStandardComponents", oAddParams.sProp("KeepTogetherStandardComponents", ""))
            gbCachePPSProperty(oclientinfo, "KeepTogetherChangedComponents", oAddParams.sProp("KeepTogetherChangedComponents", ""))

            ' AddScrapQuantity ermitteln
            ' Die erwartete Ausschußmenge aus dem Bedarf oder der Stückliste auf die bestellte 
            ' Menge hinzufügen. Diese Konfiguration kann über die Property "AddScrapQuantity" 
            ' vorgenommen werden.
            ' LFrom tdPPSGeneralProperties where PropertyName='AddScrapQuantity'
            ' Werte:
            ' Leer oder Null: Die Ausschußmenge nicht addieren. ScrapPercentage wird nicht gefüllt.
            ' AddScrapeQuantity=-1: Die Ausschußmenge bei der Menge hinzufügen.
            '                   Falls der Bedarf keine Ausschußmenge hat, wird die Ausschußmenge
            '                   aus der Stückliste genommen.
            '
            g_param_lAddScrapQuantity = glGetPPSProperty(oclientinfo, "AddScrapQuantity")

            ' PosParams arrives as one string. It is cached whole and also split by
            ' DynamicObjectTools.gbInit into single properties.
            gbCachePPSProperty(oclientinfo, "PosParams", oAddParams.sProp("PosParams", ""))

            DynamicObjectTools.gbInit(oPosDynObject, oAddParams.sProp("PosParams", ""))
            ' Each parsed property is cached under "PosParam" plus its own name; for example, a
            ' property named Depth becomes the cache key PosParamDepth.
            For Each oProperty In oPosDynObject
                gbCachePPSProperty(oclientinfo, "PosParam" & oProperty.sName, gsCStr(oProperty.vntValue))
            Next

            ' Only zero is rejected here; negative quantities pass this check. Because the check
            ' comes after the caching above, the cache is already updated when 0 is returned.
            If cQuantity = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Es kann kein Auftrag mit der Menge 0 angelegt werden"))
                Return 0
            End If

            ' Payload for handlers of the PPS/CreatePPSOrder before event; it carries the raw
            ' arguments, before any scrap adjustment.
            oMovement = New DynamicObject
            oMovement.Prop("ComponentID") = lComponentID
            oMovement.Prop("Quantity") = cQuantity
            oMovement.Prop("Unit") = sUnit
            oMovement.Prop("MainPPSOrderID") = lMainPPSOrderID
            oMovement.Prop("SetNoStartState") = bSetNoStartState
            oMovement.Prop("AddParams") = oAddParams
            oMovement.Prop("MainPPSOrder") = oMainPPSOrder
            oMovement.Prop("PPSParentPos") = oPPSParentPos

            sErrMessage = ""
            ' A handler can veto creation by returning False with a message. This happens before
            ' the transaction opens, so nothing needs to be rolled back.
            If Not gbRaiseBeforeEventObject(oclientinfo, "PPS", "CreatePPSOrder", "", oMovement, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return 0
            End If

            ' From here on, every early exit must call gbRollbackTrans; the Catch block does the
            ' same for exceptions.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            '----------------------------------------------------
            '---
            '--- Stückliste aus ComponentID definieren
            '---
            '----------------------------------------------------
            oComponentRecordset = grsGetDBRecordset(oclientinfo, "*", "tdComponents", "ComponentID=" & lComponentID, "", "", wfEnumDataSources.wfRDBMS)

            ' The "0=1" filter returns no rows. The recordset is used only for its Fields
            ' collection, which gives the column names and types of tdPPSOrders for the loop
            ' below.
            oUnitRecordset = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrders", "0=1", "", "", wfEnumDataSources.wfRDBMS)

            ' No row in tdComponents for this ID, so the transaction is rolled back and 0 is
            ' returned.
            If oComponentRecordset.EOF Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag kann nicht angelegt werden: unbekannte StücklistenID:") & lComponentID)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' Converts the requested quantity into cTotalQuantity, before any scrap is added; that
            ' value later feeds only the scrap quantity.
            ProductUnit.gbConvertToBaseUnit(oclientinfo, cQuantity, sUnit, lProductID, cTotalQuantity)

            ' With AddScrapQuantity on, the expected scrap is added to the ordered quantity. A
            ' ScrapPercentage parameter is preferred over the component's own ScrapPercentage
            ' column.
            If g_param_lAddScrapQuantity = wfEnumBooleanValues.wfTrue Then
                ' Wenn Ausschußmneg addieren gesetzt ist, muß ein ev. vorhandener 
                ' Ausschußprozentsatz aus den Parametern oder der Stückliste
                ' raus gerechnet werden. 
                If oAddParams.bPropExists("ScrapPercentage") Then
                    ' A parameter that cannot be read as a number counts as 0, which leaves the
                    ' quantity unchanged.
                    cScrapPercentage = oAddParams.cProp("ScrapPercentage", 0)
                Else
                    cScrapPercentage = oComponentRecordset.Fields("ScrapPercentage").cValue
                End If

                ' Example: 100 ordered with 5 percent scrap gives (100 + 5) * 100 / 100 = 105.
                ' This enlarged value goes into OrderQuantity, into BaseQuantity and into the
                ' quantity handed to the positions.
                If cScrapPercentage <> 0 Then
                    ' Prozentsatz raus rechnen
                    cQuantity = ((100 + cScrapPercentage) * cQuantity) / 100
                End If
                ' Reset after use, so a ScrapQuantity column can only arise if the field loop
                ' reads a percentage again from the component.
                cScrapPercentage = 0
            End If

            '----------------------------------------------------
            '---
            '--- Felder und Werte des PPS Auftrags aufbauen
            '---
            '----------------------------------------------------
            sFieldNames = "PPSOrderID,PPSOrderNumber,CreationDate,CreationUser,OrderQuantity,OrderUnit,OrderDecimals,UnitConversion,BaseDecimals,BaseQuantity,DivisionNr,ParentPPSOrderID,WarehouseIn,MainPPSOrderID,OrderSubLevel,OrderPosPrefix"

            ' Placeholders $1$ to $16$ match the sixteen fixed column names one by one, and each
            ' $n$ is later replaced by its value. The closing $ keeps $1$ from matching inside
            ' $10$ to $16$. Values added by the loop are appended after the placeholders, so the
            ' order of names and values must stay in step.
            sSQLValues = "$1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$,$16$"
            ' Reserved before the INSERT so the ID can be placed into $1$ and then reused for the
            ' reload and for position creation.
            lPPSOrderID = glGetNextRecordID(oclientinfo, "tdPPSOrders")

            ' A manual start gets a real order number from gsFormatBaseNumberNew. With
            ' bSetNoStartState, the number column receives a fixed translated text instead.
            If Not bSetNoStartState Then
                ' manueller Start
                sCurrentValue = gsFormatBaseNumberNew(oclientinfo, "*", "PPSOrders")
            Else
                ' automatischer Start 
                sCurrentValue = gsTranslate(oclientinfo, "PA*Neu*")
            End If

            ' Integers are inserted as they are, texts go through gsStr2Sql, timestamps through
            ' gsDateTime2Sql and decimals through DataTypeFunctions.Str.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$1$", lPPSOrderID, True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$2$", gsStr2Sql(sCurrentValue), True)
            ' CreationDate and CreationUser come from the clock and the session here, which is why
            ' the field loop skips both names.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$3$", gsDateTime2Sql(Date.Now), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$4$", gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$5$", DataTypeFunctions.Str(cQuantity), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$6$", gsStr2Sql(sUnit), True)
            ' $11$ DivisionNr comes from the client session; $12$ ParentPPSOrderID takes the
            ' lMainPPSOrderID argument.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$11$", oclientinfo.oClientProperties.lDivisionNr, True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$12$", lMainPPSOrderID, True)

            ' Die PPSOrderID des übergeordneten Untertragsposition gibt es, wenn über eine Untertragsposition ein 
            ' neuer Untertrag angelegt wird.
            If Not oMainPPSOrder Is Nothing Then
                ' With a main order, MainPPSOrderID is its PPSOrderID and OrderSubLevel is its
                ' CurrentOrderSubLevel as loaded. Without one, both are 0.
                sSQLValues = StringFunctions.Replace(sSQLValues, "$14$", oMainPPSOrder.oMember.lProp("PPSOrderID", 0), True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$15$", oMainPPSOrder.oMember.lProp("CurrentOrderSubLevel", 0), True)
            Else
                sSQLValues = StringFunctions.Replace(sSQLValues, "$14$", 0, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$15$", 0, True)
            End If

            ' Alle Felder / Eigenschaft von oAddParams in Sql übertragen

            'Wenn die Position eines übergeordneten Auftrags vorhanden ist 
            'muss das hier gesetzt werden
            If Not oPPSParentPos Is Nothing Then
                ' OrderPosPrefix joins the parent position's own prefix and its PosNumber with a
                ' dot. For example, prefix "1.2" with PosNumber "3" gives "1.2.3", and an empty
                ' prefix with PosNumber "4" gives "4".
                sCurrentValue = oPPSParentPos.oMember.sProp("OrderPosPrefix", "")
                If sCurrentValue <> "" Then sCurrentValue = sCurrentValue & "."
                sCurrentValue = sCurrentValue & oPPSParentPos.oMember.sProp("PosNumber", "")
                sSQLValues = StringFunctions.Replace(sSQLValues, "$16$", gsStr2Sql(sCurrentValue), True)
            Else
                ' Without a parent position, the prefix is stored as an empty text.
                sSQLValues = StringFunctions.Replace(sSQLValues, "$16$", gsStr2Sql(""), True)
            End If

            ' Walks every column of tdPPSOrders. A column also present in tdComponents takes the
            ' caller's oAddParams value if one is given, otherwise the component's value. A column
            ' missing from tdComponents is written only when oAddParams has it.
            For Each oFld In oUnitRecordset.Fields
                If oFld.Name <> "CreationDate" And _
                    oFld.Name <> "CreationUser" Then
                    ' (in das Feld "ScrapPercentage" wird in der PPS Funktion nichts eingetragen, 
                    ' in der Bedarffunktion oder Stücklisten Funktion gesetzt)
                    If oComponentRecordset.Fields.bItemExists(oFld.Name) Then
                        ' Captures the component's ProductID even when oAddParams overrides that
                        ' column, because this assignment runs before the override check.
                        If oFld.Name = "ProductID" Then lProductID = oComponentRecordset.Fields(oFld.Name).lValue
                        If Not oAddParams Is Nothing Then
                            If oAddParams.bPropExists(oFld.Name) Then
                                ' Übernehmen eines Wertes vom Benutzer (übergebene Parameter
                                ' oder sogar von Benutzer gesetzte Eigenschaft des DBO)
                                Select Case oFld.Type
                                    ' Each column type picks the matching typed getter and SQL
                                    ' formatting; any other type is written as quoted text.
                                    Case wfEnumDataTypes.wfLong
                                        sCurrentValue = gsCStr(oAddParams.lProp(oFld.Name, 0))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDateOnly
                                        ' Date.MinValue is the fallback when the parameter cannot
                                        ' be read as a date.
                                        sCurrentValue = gsDate2Sql(oAddParams.dtProp(oFld.Name, Date.MinValue))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDateTime
                                        sCurrentValue = gsDateTime2Sql(oAddParams.dtProp(oFld.Name, Date.MinValue))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDouble
                                        sCurrentValue = DataTypeFunctions.Str(oAddParams.cProp(oFld.Name, 0))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfString
                                        sCurrentValue = gsStr2Sql(oAddParams.sProp(oFld.Name, ""))
                                        sCurrentField = oFld.Name
                                    Case Else
                                        sCurrentValue = gsStr2Sql(oAddParams.sProp(oFld.Name, ""))
                                        sCurrentField = oFld.Name
                                End Select

                                ' The value list is never empty here, because the placeholders
                                ' come first, so a separator is always added before the new
                                ' column.
                                If sSQLValues <> "" Then
                                    sSQLValues = sSQLValues & ","
                                    sFieldNames = sFieldNames & ","
                                End If
                                sFieldNames = sFieldNames & sCurrentField
                                sSQLValues = sSQLValues & sCurrentValue

                                ' Mengeneinheit / ScrapQuantity
                                If oFld.Name = "ScrapProductID" Then lScrapProductID = oAddParams.lProp(oFld.Name, 0)

                                bValueSet = True
                            Else
                                bValueSet = False
                            End If
                        Else
                            bValueSet = False
                        End If

                        ' Component fallback. This is also the only place where ScrapProductID and
                        ' ScrapPercentage are read from the component for the scrap columns.
                        If Not bValueSet Then
                            ' benötigen werte aus der Stückliste um Ausschußmenge und
                            ' Einheit zu berechnen 
                            ' Holen benötigter Werte aus der Bedarfstabelle
                            ' für Ausschußmenge, ...
                            If oFld.Name = "ScrapProductID" Then lScrapProductID = oComponentRecordset.Fields(oFld.Name).lValue
                            ' The component's ScrapPercentage matters only when no parameter
                            ' overrides the column; it then decides whether a ScrapQuantity is
                            ' written.
                            If oFld.Name = "ScrapPercentage" Then cScrapPercentage = oComponentRecordset.Fields(oFld.Name).cValue

                            ' Effekt: Felder, die in Stückliste vorhanden sind und nicht übergeben werden
                            ' werden aus der Stückliste genommen. Das heißt, falls der Benutzer Werte 
                            ' manipuliert hat, werden diese auf die alten Werte zurück gestellt.

                            ' default
                            Select Case oFld.Type
                                ' Same type switch as above, but reading the component row, so
                                ' values on the order that differ from the component are replaced
                                ' by the component's values.
                                Case wfEnumDataTypes.wfLong
                                    sCurrentValue = gsCStr(oComponentRecordset.Fields(oFld.Name).lValue)
                                    sCurrentField = oFld.Name
                                Case wfEnumDataTypes.wfDateOnly
                                    sCurrentValue = gsDate2Sql(oComponentRecordset.Fields(oFld.Name).dtValue)
                                    sCurrentField = oFld.Name
                                Case wfEnumDataTypes.wfDateTime
                                    sCurrentValue = gsDateTime2Sql(oComponentRecordset.Fields(oFld.Name).dtValue)
                                    sCurrentField = oFld.Name
                                Case wfEnumDataTypes.wfDouble
                                    sCurrentValue = DataTypeFunctions.Str(oComponentRecordset.Fields(oFld.Name).cValue)
                                    sCurrentField = oFld.Name
                                Case wfEnumDataTypes.wfString
                                    sCurrentValue = gsStr2Sql(oComponentRecordset.Fields(oFld.Name).sValue)
                                    sCurrentField = oFld.Name
                                Case Else
                                    sCurrentValue = gsStr2Sql(oComponentRecordset.Fields(oFld.Name).sValue)
                                    sCurrentField = oFld.Name
                            End Select

                            If sSQLValues <> "" Then
                                sSQLValues = sSQLValues & ","
                                sFieldNames = sFieldNames & ","
                            End If
                            sFieldNames = sFieldNames & sCurrentField
                            sSQLValues = sSQLValues & sCurrentValue
                        End If
                    Else
                        ' A column missing from tdComponents is written only when oAddParams names
                        ' it. Otherwise it is left out of the INSERT entirely.
                        If Not oAddParams Is Nothing Then
                            If oAddParams.bPropExists(oFld.Name) Then
                                ' Übernehmen eines Wertes vom Benutzer (übergebene Parameter
                                ' oder sogar von Benutzer gesetzte Eigenschaft des DBO)
                                Select Case oFld.Type
                                    Case wfEnumDataTypes.wfLong
                                        sCurrentValue = gsCStr(oAddParams.lProp(oFld.Name, 0))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDateOnly
                                        sCurrentValue = gsDate2Sql(oAddParams.dtProp(oFld.Name, Date.MinValue))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDateTime
                                        sCurrentValue = gsDateTime2Sql(oAddParams.dtProp(oFld.Name, Date.MinValue))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDouble
                                        sCurrentValue = DataTypeFunctions.Str(oAddParams.cProp(oFld.Name, 0))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfString
                                        sCurrentValue = gsStr2Sql(oAddParams.sProp(oFld.Name, ""))
                                        sCurrentField = oFld.Name
                                    Case Else
                                        sCurrentValue = gsStr2Sql(oAddParams.sProp(oFld.Name, ""))
                                        sCurrentField = oFld.Name
                                End Select

                                If sSQLValues <> "" Then
                                    sSQLValues = sSQLValues & ","
                                    sFieldNames = sFieldNames & ","
                                End If
                                sFieldNames = sFieldNames & sCurrentField
                                sSQLValues = sSQLValues & sCurrentValue
                            End If
                        End If
                    End If
                End If
            Next

            'Die WarehouseIn ermitteln
            lWarehouseIn = PPSOrderStockFunctions.glGetWarehouseIn(oclientinfo, lProductID)
            ' $13$ can be filled only now, because the receiving warehouse depends on the
            ' lProductID found in the loop.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$13$", lWarehouseIn, True)

            '--------------------------------------------
            'Die zusätzlichen Mengeneigenschaften bedienen
            lBaseDecimals = DataMethods.glGetDBValue(oclientinfo, "BaseDecimals", "tdProducts", "ProductID=" & lProductID, 0, wfEnumDataSources.wfRDBMS)
            ' $9$ BaseDecimals comes from the product row; it is 0 if the product row is missing.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$9$", lBaseDecimals, True)

            ' Looks for a unit definition of the ordered unit for this product, to fill
            ' OrderDecimals ($7$), UnitConversion ($8$) and BaseQuantity ($10$).
            oUnitRecordset = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductUnits", "ProductID=" & lProductID & " AND Unit=" & gsStr2Sql(sUnit), "", "", wfEnumDataSources.wfRDBMS)
            ' No unit row: the order unit is treated as the base unit. For example, 5 ordered
            ' gives BaseQuantity 5, UnitConversion 1 and OrderDecimals equal to BaseDecimals.
            If oUnitRecordset.EOF Then
                ' einheiten eraten
                sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", lBaseDecimals, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$8$", 1, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$10$", DataTypeFunctions.Str(cQuantity), True)
                cResultQuantity = cQuantity
            Else
                ' einheiten aus produktinofmrationen holen
                sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", oUnitRecordset.Item("UnitDecimals").lValue, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$8$", DataTypeFunctions.Str(oUnitRecordset.Item("UnitConversion").cValue), True)
                ' Converts the possibly scrap-enlarged cQuantity; the result becomes BaseQuantity
                ' and the size of positions and start state.
                ProductUnit.gbConvertToBaseUnit(oclientinfo, cQuantity, sUnit, lProductID, cResultQuantity)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$10$", DataTypeFunctions.Str(cResultQuantity), True)
            End If

            '--------------------------------------------
            'Die zusätzliche Ausschußmengeneigenschaften bedienen
            If lScrapProductID <> 0 And cScrapPercentage <> 0 Then
                ' Example: cTotalQuantity 200 and 5 percent give ScrapQuantity 200 * 5 / 100 = 10.
                ' The field and its value are appended as a pair to keep both lists aligned.
                cScrapQuantity = (cTotalQuantity * cScrapPercentage) / 100
                sSQLValues = sSQLValues & "," & DataTypeFunctions.Str(cScrapQuantity)
                sFieldNames = sFieldNames & ",ScrapQuantity"
            End If

            ' The scrap warehouse and unit are added whenever a scrap product is known, whatever
            ' the percentage. The warehouse column is left out when no warehouse is found.
            If lScrapProductID <> 0 Then
                'Die ScrapWarehouseID ermitteln
                lWarehouseIn = PPSOrderStockFunctions.glGetWarehouseIn(oclientinfo, lScrapProductID)
                If lWarehouseIn <> 0 Then
                    sSQLValues = sSQLValues & "," & lWarehouseIn
                    sFieldNames = sFieldNames & ",ScrapWarehouseID"
                End If

                ' Die Einheit auf die Basiseinheit des Ausschußartikels setzen
                sScrapUnit = DataMethods.gsGetDBValue(oclientinfo, "BaseUnit", "tdProducts", "ProductID=" & lScrapProductID, "", wfEnumDataSources.wfRDBMS)
                ' ScrapUnit is the scrap product's base unit; it is an empty text if that product
                ' row is missing.
                sSQLValues = sSQLValues & "," & gsStr2Sql(sScrapUnit)
                sFieldNames = sFieldNames & ",ScrapUnit"

            End If

            ' A result of 0 from glDBExecute is treated as a failed insert.
            sSQL = "INSERT tdPPSOrders(" & sFieldNames & ") VALUES(" & sSQLValues & ")"
            If DataMethods2.glDBExecute(oclientinfo, sSQL) = 0 Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden: StücklistenID:") & lComponentID)
                Return 0
            End If

            ' Reload, so the order object holds the stored row before positions are attached to
            ' its oPositions and oMember.
            If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' Die Positionen anlegen
            If Not PPSOrderPosFunctions.gbCreatePPSOrderPositionsFromComponent(oclientinfo, lPPSOrderID, lComponentID, cResultQuantity, 1, oPPSOrder.oPositions, oPPSOrder.oMember, 0, bSetNoStartState, oPPSOrder) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden. Beim Erstellen der Positionen ist ein Fehler aufgetreten. StücklistenID:") & lComponentID)
                Return 0
            End If

            ' Starteintrag machen
            ' Starteinträge sind im manuell start Fall immer schon vorhanden
            ' im automatischen Start Fall immer komplett erzeugt
            If Not bSetNoStartState Then
                ' The start state is written only for a manual start. The order is reloaded first,
                ' so the state is set on the order with its freshly built positions, using the
                ' base quantity cResultQuantity.
                iState = PPSOrderStateFunctions.glGetPPSStateTypeIDStart(oclientinfo)
                oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True)
                If Not PPSOrderStateFunctions.gbSetOrderState(oclientinfo, oPPSOrder, iState, cResultQuantity, True) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht in den Erfasststatus versetzt werden."))
                    Return 0
                End If
            End If

            ' Erzeugen der Plankalkulation
            If Not PPSOrderCalculationFunctions.gbSetPlanCostInfo(oclientinfo, oPPSOrder) Then
                ' Plan cost creation runs for both start modes; a failure here undoes the whole
                ' creation.
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Werte der Plankalkulation konnten nicht erzeugt werden."))
                Return 0
            End If

            ' Fresh payload for the after event. Unlike the before event it carries the loaded
            ' PPSOrder, and its Quantity now includes any scrap added above.
            oMovement = New DynamicObject
            oMovement.Prop("ComponentID") = lComponentID
            oMovement.Prop("Quantity") = cQuantity
            oMovement.Prop("Unit") = sUnit
            oMovement.Prop("MainPPSOrderID") = lMainPPSOrderID
            oMovement.Prop("SetNoStartState") = bSetNoStartState
            oMovement.Prop("AddParams") = oAddParams
            oMovement.Prop("MainPPSOrder") = oMainPPSOrder
            oMovement.Prop("PPSParentPos") = oPPSParentPos
            oMovement.Prop("PPSOrder") = oPPSOrder

            sErrMessage = ""
            ' An after-event handler can still cancel; the transaction is then rolled back and 0
            ' is returned.
            If Not gbRaiseAfterEventObject(oclientinfo, "PPS", "CreatePPSOrder", "", oMovement, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' Only this commit makes everything written since gbBeginTrans permanent.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)

            Return lPPSOrderID

        Catch ex As Exception
            ' Any exception ends here with a rollback and a translated message that includes the
            ' exception text.
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden: unbekannter Fehler:") & ex.Message)
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Orders the whole open quantity of the proposal, signalled by passing 0 as cSubQuantity.
    ''' </summary>
    Public Shared Function glCreatePPSOrderFromProposal(ByVal oclientinfo As ClientInfo, ByVal lPPSProposalID As Integer) As Integer
        Return glCreatePPSOrderFromProposal(oclientinfo, lPPSProposalID, 0)
    End Function


    ''' <summary>
    ''' Creates one production order for a proposal and then books the ordered quantity back onto
    ''' the proposal. The order itself comes from glCreatePPSOrder. This method opens no transaction
    ''' of its own, so the link record, the proposal save and the auto-close run as separate steps
    ''' after the order exists.
    ''' </summary>
    Public Shared Function glCreatePPSOrderFromProposal(ByVal oclientinfo As ClientInfo, ByVal lPPSProposalID As Integer, ByVal cSubQuantity As Decimal) As Integer

        Dim oPPSProposal As PPSProposal
        Dim oPPSProposalPPSOrder As PPSProposalOrder
        Dim cOrderQuantity As Decimal
        Dim lComponentID As Integer
        Dim lPPSOrderID As Integer
        ' Extra parameters for glCreatePPSOrder; only SalesOrderPosID, ProjectID, NextEnddate and
        ' PlanningType are set here.
        Dim oParams As DynamicObject
        Dim sUnit As String
        Dim oRecordset As Recordset
        ' Days subtracted from the sales delivery date to get the target end date.
        Dim lWaitDays As Integer

        Try

            oPPSProposal = New PPSProposal
            oPPSProposalPPSOrder = New PPSProposalOrder
            oParams = New DynamicObject

            '---------------------------------------------------------
            ' Laden des Bedarfes
            '---------------------------------------------------------
            If Not oPPSProposal.bLoad(oclientinfo, lPPSProposalID) Then Return 0

            ' Ermittlung der ComponentID
            lComponentID = glGetComponentID(oclientinfo, oPPSProposal.oMember.lProp("ProductID", 0), oPPSProposal.oMember.lProp("VariantID", 0), 0)

            ' glGetComponentID is called with version 0, so it looked for the Status=1 component
            ' of the proposal's product and variant and found none.
            If lComponentID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Es wurde keine freigegenem Version der Stücklist gefunden."))
                Return 0
            End If

            ' cSubQuantity 0 means the open quantity: Quantity minus QuantityPurchaseOrder minus
            ' QuantityPPSOrder. For example, 100 - 20 - 30 gives 50.
            If cSubQuantity = 0 Then
                ' komplette offene Menge anlegen
                cOrderQuantity = oPPSProposal.oMember.cProp("Quantity", 0) - oPPSProposal.oMember.cProp("QuantityPurchaseOrder", 0) - oPPSProposal.oMember.cProp("QuantityPPSOrder", 0)
                ' wenn keine offene Menge vorhanden dann wird ein Fehler geworfen
                If cOrderQuantity < 0 Then
                    ' Only a negative open quantity is reported here. Exactly 0 passes on and is
                    ' rejected by the next check with a different message.
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Es konnte keine offene Menge ermittelt werden."))
                    Return 0
                End If
            Else
                ' A caller-given partial quantity is used as it is, without comparing it to the
                ' open quantity.
                cOrderQuantity = cSubQuantity
            End If

            ' wenn eine zu kleine Menge angegeben wurde
            If cOrderQuantity <= 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Geben Sie eine Auttragsmenge an."))

                Return 0
            End If

            ' The order is created in the proposal's unit.
            sUnit = oPPSProposal.oMember.sProp("Unit", "")

            '---------------------------------------------------------
            ' Einträge für die Menge und den Einheitverantwortliche
            ' vornehmen
            '---------------------------------------------------------
            oParams.Prop("SalesOrderPosID") = oPPSProposal.oMember.lProp("SalesOrderPosID", 0)

            ' takeover projectid
            oRecordset = DataMethods.grsGetDBRecordset(oclientinfo, "tdSalesOrders.ProjectID, tdSalesOrderPos.DeliveryDate", _
                                        "tdSalesOrders inner join tdSalesOrderPos on tdSalesOrders.OrderID=tdSalesOrderPos.OrderID ", _
                                        "OrderPosID=" & oParams.lProp("SalesOrderPosID", 0), _
                                        "", "", wfEnumDataSources.wfRDBMS)
            ' ProjectID and the end date are passed only when the linked sales order position is
            ' found. A proposal without one leaves planning to the defaults.
            If Not oRecordset.EOF Then
                ' WaitDaysScheduling moves the target end date back from the delivery date; for
                ' example, a delivery on the 20th with 3 wait days gives a NextEnddate on the
                ' 17th.
                lWaitDays = glGetPPSProperty(oclientinfo, "WaitDaysScheduling")
                ' Die Einplanung des Termin- und Projektverantwortlichen
                oParams.Prop("ProjectID") = oRecordset.Item("ProjectID").lValue
                ' An unset delivery date, equal to the default Date value, gives an empty
                ' NextEnddate and leaves PlanningType to the default filled in glCreatePPSOrder.
                If oRecordset.Item("DeliveryDate").dtValue = Nothing Then
                    oParams.Prop("NextEnddate") = ""
                Else
                    oParams.Prop("NextEnddate") = oRecordset.Item("DeliveryDate").dtValue.AddDays(-1 * lWaitDays)
                    ' Because PlanningType is now present, glCreatePPSOrder does not replace it
                    ' with DefaultPlanningType.
                    oParams.Prop("PlanningType") = 1 ' Rückwärtsterminierung einsetzen
                End If
            End If
            '----------------------------------------------------------
            ' Anlegen des Produktionsauftrages
            '----------------------------------------------------------
            lPPSOrderID = glCreatePPSOrder(oclientinfo, lComponentID, cOrderQuantity, sUnit, 0, False, oParams)

            ' glCreatePPSOrder has already added its own message to oErrors, so none is added
            ' here.
            If lPPSOrderID = 0 Then
                Return 0
            End If

            '----------------------------------------------------------
            ' Eintragen der Produktionsauftragsinformation in den Bdarf
            '----------------------------------------------------------
            oPPSProposalPPSOrder.oMember.Prop("QuantityPurchaseOrder") = oPPSProposalPPSOrder.oMember.cProp("QuantityPurchaseOrder", 0) + cOrderQuantity

            ' Link record between the proposal and the new order. BaseQuantity holds the ordered
            ' quantity in the proposal's unit, and OrderID is set to 0.
            oPPSProposalPPSOrder.oMember.Prop("PPSProposalID") = oPPSProposal.oMember.lProp("PPSProposalID", 0)
            oPPSProposalPPSOrder.oMember.Prop("PPSOrderID") = lPPSOrderID
            oPPSProposalPPSOrder.oMember.Prop("OrderID") = 0
            oPPSProposalPPSOrder.oMember.Prop("BaseQuantity") = cOrderQuantity

            ' A 0 returned from here on means the link or proposal update failed after the order
            ' was created.
            If Not oPPSProposalPPSOrder.bInsert(oclientinfo) Then Return 0

            ' QuantityPPSOrder grows by the ordered amount, which lowers the open quantity that
            ' the next call with cSubQuantity 0 computes.
            oPPSProposal.oMember.Prop("QuantityPPSOrder") = oPPSProposal.oMember.cProp("QuantityPPSOrder", 0) + cOrderQuantity
            If Not oPPSProposal.bSave(oclientinfo) Then Return 0

            'Alle pegging Vorschläge löschen
            PPSProposalEditFunctions.gbClearEntries(oclientinfo, lPPSProposalID)

            ' Once purchase and PPS quantities together cover the proposal, for example 20 + 80 >=
            ' 100, and PPSProposalAutoClose is set, the proposal is closed. A missing setting
            ' counts as 0, which leaves the proposal open.
            If oPPSProposal.oMember.cProp("QuantityPurchaseOrder", 0) + oPPSProposal.oMember.cProp("QuantityPPSOrder", 0) >= oPPSProposal.oMember.cProp("Quantity", 0) Then
                If glGetPPSProperty(oclientinfo, "PPSProposalAutoClose", 0) = wfEnumBooleanValues.wfTrue Then
                    oPPSProposal.oMember.Prop("IsClosed") = CInt(wfEnumBooleanValues.wfTrue)
                    If Not PPSProposalFunctions.gbSetClosed(oclientinfo, lPPSProposalID, oPPSProposal.oMember.lProp("IsClosed", 0)) Then
                        Return 0
                    End If
                End If
            End If

            Return lPPSOrderID
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwarteter Fehler beim Erzeugen der Produktionsauftrages:") & ex.Message)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Copies an existing order, lPPSOrderID, into a new one for cQuantity in sBaseUnit. The fixed
    ''' columns come from placeholders, and every other column is copied from the base order.
    ''' SalesOrderPosID, like any column the base order lacks, is written only when oAddParams has
    ''' it. Positions are copied from the base order instead of being built from a component.
    ''' </summary>
    Public Shared Function glCreatePPSOrderFromPPSOrder(ByVal oclientinfo As ClientInfo, _
                                                        ByVal lPPSOrderID As Integer, _
                                                        ByVal cQuantity As Decimal, _
                                                        ByVal sBaseUnit As String, _
                                                        ByVal lMainPPSOrderID As Integer, _
                                                        ByVal oAddParams As DynamicObject, _
                                                        ByVal bSetNoStartState As Boolean) As Integer

        ' The new order, filled by the reload after the INSERT.
        Dim oPPSOrder As New PPSOrder
        ' Source order, loaded before anything is written; its columns and positions are copied.
        Dim oBasePPSOrder As New PPSOrder
        Dim oOrderRecordset As Recordset
        Dim oMovement As DynamicObject
        Dim sFieldNames As String
        Dim sSQLValues As String
        Dim oFld As Field
        Dim sCurrentValue As String
        Dim sCurrentField As String
        Dim lProductID As Integer

        Try

            Dim cResultQuantity As Decimal
            Dim lBaseDecimals As Integer
            Dim lWarehouseIn As Integer

            Dim sErrMessage As String
            Dim sSQL As String
            Dim iState As Integer

            ' prüfen ob PlanningType-Eigenschaft vorhanden ist
            If oAddParams Is Nothing Then oAddParams = New DynamicObject
            ' Only PlanningType gets a default here; the reduce-quantity and keep-together
            ' settings are neither filled in nor cached by this method.
            If Not oAddParams.bPropExists("PlanningType") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("PlanningType") = glGetPPSProperty(oclientinfo, "DefaultPlanningType")
            End If

            '---------------------------------------------------------------
            '---
            ' Den PPS Auftrag erzeugen
            '---
            '---------------------------------------------------------------

            If cQuantity = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Es kann kein Auftrag mit der Menge 0 angelegt werden"))
                Return 0
            End If

            ' The base order is loaded before the event and the transaction, so a missing base
            ' order fails with nothing to roll back.
            If Not oBasePPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True, True) Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der Basisauftrag kann nicht geladen werden."))
                Return 0
            End If

            ' Before-event payload for handlers of PPS/CreatePPSOrderFromPPSOrder; the PPSOrderID
            ' entry is still the base order's ID.
            oMovement = New DynamicObject
            oMovement.Prop("PPSOrderID") = lPPSOrderID
            oMovement.Prop("Quantity") = cQuantity
            oMovement.Prop("BaseUnit") = sBaseUnit
            oMovement.Prop("MainPPSOrderID") = lMainPPSOrderID
            oMovement.Prop("AddParams") = oAddParams
            oMovement.Prop("SetNoStartState") = bSetNoStartState

            sErrMessage = ""
            ' A veto here returns 0 before the transaction starts.
            If Not gbRaiseBeforeEventObject(oclientinfo, "PPS", "CreatePPSOrderFromPPSOrder", "", oMovement, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return 0
            End If

            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            ' Empty query on tdPPSOrders, used only for its column names and types.
            oOrderRecordset = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrders", "0=1", "", "", wfEnumDataSources.wfRDBMS)

            '----------------------------------------------------
            '---
            '--- Felder und Werte des PPS Auftrags aufbauen
            '---
            '----------------------------------------------------
            sFieldNames = "PPSOrderID,PPSOrderNumber,CreationDate,CreationUser,OrderQuantity,OrderUnit,OrderDecimals,UnitConversion,BaseDecimals,BaseQuantity,DivisionNr,ParentPPSOrderID,WarehouseIn"
            ' Thirteen placeholders, matching the thirteen fixed column names in the same order.
            sSQLValues = "$1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$"

            ' lPPSOrderID is reused: from here on it holds the new order's ID, not the base
            ' order's.
            lPPSOrderID = glGetNextRecordID(oclientinfo, "tdPPSOrders")

            ' As in glCreatePPSOrder, a manual start draws a real number, and a start without
            ' state stores a fixed translated text.
            If Not bSetNoStartState Then
                ' manueller Start Fall
                sCurrentValue = gsFormatBaseNumberNew(oclientinfo, "*", "PPSOrders")
            Else
                ' automatischer Start Fall
                sCurrentValue = gsTranslate(oclientinfo, "PA*Neu*")
            End If

            sSQLValues = StringFunctions.Replace(sSQLValues, "$1$", lPPSOrderID, True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$2$", gsStr2Sql(sCurrentValue), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$3$", gsDateTime2Sql(Date.Now), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$4$", gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$5$", DataTypeFunctions.Str(cQuantity), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$6$", gsStr2Sql(sBaseUnit), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$11$", oclientinfo.oClientProperties.lDivisionNr, True)
            ' $12$ ParentPPSOrderID takes the lMainPPSOrderID argument.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$12$", lMainPPSOrderID, True)

            ' Alle Felder / Eigenschaft von oAddParams in Sql übertragen

            For Each oFld In oOrderRecordset.Fields
                ' Every column already covered by a placeholder is excluded here, so it cannot
                ' appear twice in the INSERT. MainPPSOrderID, OrderSubLevel and OrderPosPrefix are
                ' therefore copied like any other column of the base order.
                If oFld.Name <> "CreationDate" And _
                     oFld.Name <> "CreationUser" And _
                     oFld.Name <> "PPSOrderID" And _
                     oFld.Name <> "PPSOrderNumber" And _
                     oFld.Name <> "OrderQuantity" And _
                     oFld.Name <> "OrderUnit" And _
                     oFld.Name <> "OrderDecimals" And _
                     oFld.Name <> "BaseQuantity" And _
                     oFld.Name <> "BaseDecimals" And _
                     oFld.Name <> "UnitConversion" And _
                     oFld.Name <> "DivisionNr" And _
                     oFld.Name <> "ParentPPSOrderID" And _
                     oFld.Name <> "WarehouseIn" Then
                    ' (verhindern des setzens der Beträge)

                    ' in das Feld "ScrapPercentage" wird in der PPS Funktion nichts eingetragen, 
                    ' in der Bedarffunktion oder Stücklisten Funktion gesetzt
                    If oBasePPSOrder.oMember.bPropExists(oFld.Name) And oFld.Name <> "SalesOrderPosID" Then

                        ' lProductID comes from the base order and drives the warehouse, decimals
                        ' and unit lookups below.
                        If oFld.Name = "ProductID" Then lProductID = oBasePPSOrder.oMember.lProp(oFld.Name, 0)

                        Select Case oFld.Type
                            Case wfEnumDataTypes.wfLong
                                ' Integer columns are copied through the base order's text form of
                                ' the value.
                                sCurrentValue = gsCStr(oBasePPSOrder.oMember.sProp(oFld.Name, ""))
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfDateOnly
                                sCurrentValue = gsDate2Sql(oBasePPSOrder.oMember.dtProp(oFld.Name, Date.MinValue))
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfDateTime
                                sCurrentValue = gsDateTime2Sql(oBasePPSOrder.oMember.dtProp(oFld.Name, Date.MinValue))
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfDouble
                                sCurrentValue = DataTypeFunctions.Str(oBasePPSOrder.oMember.cProp(oFld.Name, 0))
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfString
                                sCurrentValue = gsStr2Sql(oBasePPSOrder.oMember.sProp(oFld.Name, ""))
                                sCurrentField = oFld.Name
                            Case Else
                                sCurrentValue = gsStr2Sql(oBasePPSOrder.oMember.sProp(oFld.Name, ""))
                                sCurrentField = oFld.Name
                        End Select

                        If sSQLValues <> "" Then
                            sSQLValues = sSQLValues & ","
                            sFieldNames = sFieldNames & ","
                        End If
                        sFieldNames = sFieldNames & sCurrentField
                        sSQLValues = sSQLValues & sCurrentValue
                    Else
                        ' Reached for SalesOrderPosID and for columns the base order lacks; they
                        ' are written only if oAddParams supplies them.
                        If Not oAddParams Is Nothing Then
                            If oAddParams.bPropExists(oFld.Name) Then
                                ' Übernehmen eines Wertes vom Benutzer (übergebene Parameter
                                ' oder sogar von Benutzer gesetzte Eigenschaft des DBO)
                                Select Case oFld.Type
                                    Case wfEnumDataTypes.wfLong
                                        sCurrentValue = gsCStr(oAddParams.lProp(oFld.Name, 0))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDateOnly
                                        sCurrentValue = gsDate2Sql(oAddParams.dtProp(oFld.Name, Date.MinValue))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDateTime
                                        sCurrentValue = gsDateTime2Sql(oAddParams.dtProp(oFld.Name, Date.MinValue))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfDouble
                                        sCurrentValue = DataTypeFunctions.Str(oAddParams.cProp(oFld.Name, 0))
                                        sCurrentField = oFld.Name
                                    Case wfEnumDataTypes.wfString
                                        sCurrentValue = gsStr2Sql(oAddParams.sProp(oFld.Name, ""))
                                        sCurrentField = oFld.Name
                                    Case Else
                                        sCurrentValue = gsStr2Sql(oAddParams.sProp(oFld.Name, ""))
                                        sCurrentField = oFld.Name
                                End Select

                                If sSQLValues <> "" Then
                                    sSQLValues = sSQLValues & ","
                                    sFieldNames = sFieldNames & ","
                                End If
                                sFieldNames = sFieldNames & sCurrentField
                                sSQLValues = sSQLValues & sCurrentValue
                            End If
                        End If
                    End If


                End If
            Next

            '--------------------------------------------
            'Die WarehouseIn ermitteln
            lWarehouseIn = PPSOrderStockFunctions.glGetWarehouseIn(oclientinfo, lProductID)
            ' $13$ can be filled only now, because the warehouse lookup needs the lProductID taken
            ' in the loop.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$13$", lWarehouseIn, True)

            lBaseDecimals = DataMethods.glGetDBValue(oclientinfo, "BaseDecimals", "tdProducts", "ProductID=" & lProductID, 0, wfEnumDataSources.wfRDBMS)

            sSQLValues = StringFunctions.Replace(sSQLValues, "$9$", lBaseDecimals, True)

            ' The recordset variable is reused for the product-unit row of sBaseUnit. Without such
            ' a row, the quantity is stored unchanged as the base quantity with UnitConversion 1.
            oOrderRecordset = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductUnits", "ProductID=" & lProductID & " AND Unit=" & gsStr2Sql(sBaseUnit), "", "", wfEnumDataSources.wfRDBMS)
            If oOrderRecordset.EOF Then
                ' einheiten eraten
                sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", lBaseDecimals, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$8$", 1, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$10$", DataTypeFunctions.Str(cQuantity), True)
                cResultQuantity = cQuantity
            Else
                ' einheiten aus produktinofmrationen holen
                sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", oOrderRecordset.Item("UnitDecimals").lValue, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$8$", DataTypeFunctions.Str(oOrderRecordset.Item("UnitConversion").cValue), True)
                ' cResultQuantity, the converted base quantity, sizes the copied positions and the
                ' start state.
                ProductUnit.gbConvertToBaseUnit(oclientinfo, cQuantity, sBaseUnit, lProductID, cResultQuantity)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$10$", DataTypeFunctions.Str(cResultQuantity), True)
            End If

            sSQL = "INSERT tdPPSOrders(" & sFieldNames & ") VALUES(" & sSQLValues & ")"
            If DataMethods2.glDBExecute(oclientinfo, sSQL) = 0 Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden: Basisauftrag:") & lPPSOrderID)
                Return 0
            End If

            ' Reload of the new row. The copied positions are then built into its oPositions from
            ' oBasePPSOrder, with cResultQuantity passed as the quantity.
            If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            If Not PPSOrderPosFunctions.gbCreatePPSOrderPositionsFromPPSOrder(oclientinfo, lPPSOrderID, oBasePPSOrder, Nothing, cResultQuantity, 1, oPPSOrder.oPositions, oPPSOrder.oMember, 0, bSetNoStartState) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden. Beim Erstellen der Positionen ist ein Fehler aufgetreten. Basisauftrag:") & lPPSOrderID)
                Return 0
            End If

            ' The start state ID and the reload happen in both modes here, but the state itself is
            ' written only for a manual start.
            iState = PPSOrderStateFunctions.glGetPPSStateTypeIDStart(oclientinfo)
            oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True)

            If Not bSetNoStartState Then
                If Not PPSOrderStateFunctions.gbSetOrderState(oclientinfo, oPPSOrder, iState, cResultQuantity, True) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht in den Erfasststatus versetzt werden."))
                    Return 0
                End If
            End If

            ' Erzeugen der Plankalkulation
            If Not PPSOrderCalculationFunctions.gbSetPlanCostInfo(oclientinfo, oPPSOrder) Then
                ' Plan cost creation runs in both modes; a failure rolls back the copy.
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Werte der Plankalkulation konnten nicht erzeugt werden."))
                Return 0
            End If

            ' After-event payload; it now carries the new order's ID and the loaded new order.
            oMovement = New DynamicObject
            oMovement.Prop("PPSOrderID") = lPPSOrderID
            oMovement.Prop("Quantity") = cQuantity
            oMovement.Prop("BaseUnit") = sBaseUnit
            oMovement.Prop("MainPPSOrderID") = lMainPPSOrderID
            oMovement.Prop("AddParams") = oAddParams
            oMovement.Prop("SetNoStartState") = bSetNoStartState
            oMovement.Prop("PPSOrder") = oPPSOrder
            sErrMessage = ""
            If Not gbRaiseAfterEventObject(oclientinfo, "PPS", "CreatePPSOrderFromPPSOrder", "", oMovement, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' Commits the new order row together with its copied positions and states.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)

            Return lPPSOrderID

        Catch ex As Exception
            ' Any exception rolls back and reports the exception text.
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden: unbekannter Fehler:") & ex.Message)
            Return 0
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Erzeugen einer Unterauftrges - speziell für die Bestellterminierung gedacht
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lComponentPosID"></param>
    ''' <param name="cMainQuantity"></param>
    ''' <param name="lParentPPSOrderID"></param>
    ''' <param name="bSetNoStartState"></param>
    ''' <param name="oMainPPSOrder"></param>
    ''' <param name="oPPSParentPos"></param>
    ''' <param name="oAddParams"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function glCreateSpecialPPSOrder(ByVal oclientinfo As ClientInfo, _
                                                    ByVal lComponentPosID As Integer, _
                                                    ByVal cMainQuantity As Decimal, _
                                                    ByVal lParentPPSOrderID As Integer, _
                                                    ByVal bSetNoStartState As Boolean, _
                                                    ByVal oMainPPSOrder As PPSOrder, _
                                                    ByVal oPPSParentPos As PPSOrderPos, _
                                                    ByVal oAddParams As DynamicObject) As Integer

        ' Creates a sub-order for one component position in tdComponentPos. The position's
        ' reference product, variant and version select the component whose header fills the new
        ' order. Its quantity is cMainQuantity times the position quantity, and its positions are
        ' built from the component that owns the position, starting at the position's PosIndex.
        ' oMainPPSOrder must not be Nothing, since its PPSOrderID and CurrentOrderSubLevel are
        ' read without a check; a Nothing value ends in the Catch block with 0.
        Dim oPPSOrder As New PPSOrder
        Dim lPPSOrderID As Integer
        Dim lComponentID As Integer
        ' Component that contains the source position; positions are built from it. lComponentID,
        ' by contrast, is the component of the referenced product.
        Dim lPosComponentID As Integer
        Dim oComponentPosRecordset As Recordset
        Dim oComponentRecordset As Recordset
        Dim oMovement As DynamicObject
        Dim oProperty As DynamicObjectProperty
        Dim oPosDynObject As New DynamicObject
        Dim sFieldNames As String
        Dim sSQLValues As String
        Dim oFld As Field
        Dim sCurrentValue As String
        Dim sCurrentField As String
        Dim lProductID As Integer
        ' PosIndex of the source position, passed to position creation as the start index.
        Dim iStartPosIndex As Integer

        Dim cResultQuantity As Decimal
        Dim lBaseDecimals As Integer
        Dim lWarehouseIn As Integer

        Dim sErrMessage As String
        Dim sSQL As String
        Dim iState As Integer

        Dim oUnitRecordset As Recordset
        Dim sOrderPosPrefix As String

        oProperty = New DynamicObjectProperty
        oMovement = New DynamicObject

        Try
            ' prüfen ob PlanningType-Eigenschaft vorhanden ist
            If oAddParams Is Nothing Then oAddParams = New DynamicObject
            ' Same default filling and caching as in glCreatePPSOrder, so both paths leave the
            ' same session-cache entries behind.
            If Not oAddParams.bPropExists("PlanningType") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("PlanningType") = glGetPPSProperty(oclientinfo, "DefaultPlanningType")
            End If

            ' prüfen ob ReduceQuantityTypeStandardComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("ReduceQuantityTypeStandardComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("ReduceQuantityTypeStandardComponents") = glGetPPSProperty(oclientinfo, "DefaultReduceQuantityTypeStandardComponents")
            End If

            ' prüfen ob ReduceQuantityTypeChangedComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("ReduceQuantityTypeChangedComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("ReduceQuantityTypeChangedComponents") = glGetPPSProperty(oclientinfo, "DefaultReduceQuantityTypeChangedComponents")
            End If

            ' Caches the reduce-quantity pair in the session, where later gsGetPPSProperty calls
            ' read it.
            gbCachePPSProperty(oclientinfo, "ReduceQuantityTypeStandardComponents", oAddParams.sProp("ReduceQuantityTypeStandardComponents", ""))
            gbCachePPSProperty(oclientinfo, "ReduceQuantityTypeChangedComponents", oAddParams.sProp("ReduceQuantityTypeChangedComponents", ""))

            ' prüfen ob KeepTogetherStandardComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("KeepTogetherStandardComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("KeepTogetherStandardComponents") = glGetPPSProperty(oclientinfo, "DefaultKeepTogetherStandardComponents")
            End If

            ' prüfen ob KeepTogetherChangedComponents-Eigenschaft vorhanden ist
            If Not oAddParams.bPropExists("KeepTogetherChangedComponents") Then
                'Wenn nicht in Standard eintragen
                oAddParams.Prop("KeepTogetherChangedComponents") = glGetPPSProperty(oclientinfo, "DefaultKeepTogetherChangedComponents")
            End If

            gbCachePPSProperty(oclientinfo, "KeepTogetherStandardComponents", oAddParams.sProp("KeepTogetherStandardComponents", ""))
            gbCachePPSProperty(oclientinfo, "KeepTogetherChangedComponents", oAddParams.sProp("KeepTogetherChangedComponents", ""))

            gbCachePPSProperty(oclientinfo, "PosParams", oAddParams.sProp("PosParams", ""))

            ' PosParams is cached whole and entry by entry, as in glCreatePPSOrder.
            DynamicObjectTools.gbInit(oPosDynObject, oAddParams.sProp("PosParams", ""))
            For Each oProperty In oPosDynObject
                gbCachePPSProperty(oclientinfo, "PosParam" & oProperty.sName, gsCStr(oProperty.vntValue))
            Next

            ' Before-event payload for PPS/CreateSpecialPPSOrder with the raw arguments.
            oMovement = New DynamicObject
            oMovement.Prop("ComponentPosID") = lComponentPosID
            oMovement.Prop("MainQuantity") = cMainQuantity
            oMovement.Prop("ParentPPSOrderID") = lParentPPSOrderID
            oMovement.Prop("SetNoStartState") = bSetNoStartState
            oMovement.Prop("MainPPSOrder") = oMainPPSOrder
            oMovement.Prop("PPSParentPos") = oPPSParentPos
            oMovement.Prop("AddParams") = oAddParams

            sErrMessage = ""
            ' A veto returns 0 before the transaction starts.
            If Not gbRaiseBeforeEventObject(oclientinfo, "PPS", "CreateSpecialPPSOrder", "", oMovement, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return 0
            End If


            ' Every early exit after this point rolls back.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            '----------------------------------------------------
            '---
            '--- ComponentID/ComponentPosID aus ID ermitteln
            '---
            '----------------------------------------------------

            oComponentPosRecordset = grsGetDBRecordset(oclientinfo, "*", "tdComponentPos", "ComponentPosID=" & lComponentPosID, "", "", wfEnumDataSources.wfRDBMS)

            ' Unknown position: there is nothing to build the sub-order from.
            If oComponentPosRecordset.EOF Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Unterauftrag kann nicht angelegt werden: unbekannte Stücklistenposition:") & lComponentPosID)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' The position's own ComponentID is where positions are built from. The referenced
            ' product, variant and version select lComponentID, whose header fields fill the new
            ' order; a version of 0 makes glGetComponentID use the Status=1 row.
            lPosComponentID = oComponentPosRecordset.Item("ComponentID").lValue
            iStartPosIndex = oComponentPosRecordset.Item("PosIndex").lValue

            ' ComponentID ermitteln
            lComponentID = glGetComponentID(oclientinfo, _
                                            oComponentPosRecordset.Item("ReferenceKeyID").lValue, _
                                            oComponentPosRecordset.Item("ReferenceKeyVariantID").lValue, _
                                            oComponentPosRecordset.Item("ReferenceKeyVersionID").lValue)

            '----------------------------------------------------
            '---
            '--- Stückliste aus ComponentID definieren
            '---
            '----------------------------------------------------
            oComponentRecordset = grsGetDBRecordset(oclientinfo, "*", "tdComponents", "ComponentID=" & lComponentID, "", "", wfEnumDataSources.wfRDBMS)

            ' Empty tdPPSOrders query, used only for its column list.
            oUnitRecordset = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrders", "0=1", "", "", wfEnumDataSources.wfRDBMS)


            ' glGetComponentID returns 0 when nothing matches, which ends here.
            If oComponentRecordset.EOF Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag kann nicht angelegt werden: unbekannte StücklistenID:") & lComponentID)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            '----------------------------------------------------
            '---
            '--- Felder und Werte des PPS Auftrags aufbauen
            '---
            '----------------------------------------------------
            sFieldNames = "PPSOrderID,PPSOrderNumber,CreationDate,CreationUser,OrderQuantity,OrderUnit,OrderDecimals,UnitConversion,BaseDecimals,BaseQuantity,DivisionNr,ParentPPSOrderID,WarehouseIn,IsChangedSubOrder,MainPPSOrderID,OrderSubLevel,OrderPosPrefix"
            ' Seventeen placeholders for seventeen fixed columns; compared with glCreatePPSOrder
            ' this adds IsChangedSubOrder.
            sSQLValues = "$1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$,$13$,$14$,$15$,$16$,$17$"
            lPPSOrderID = glGetNextRecordID(oclientinfo, "tdPPSOrders")

            ' Manual start draws a real order number; a start without state stores a fixed
            ' translated text.
            If Not bSetNoStartState Then
                ' manueller Start
                sCurrentValue = gsFormatBaseNumberNew(oclientinfo, "*", "PPSOrders")
            Else
                ' automatischer Start 
                sCurrentValue = gsTranslate(oclientinfo, "PA*Neu*")
            End If

            sSQLValues = StringFunctions.Replace(sSQLValues, "$1$", lPPSOrderID, True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$2$", gsStr2Sql(sCurrentValue), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$3$", gsDateTime2Sql(Date.Now), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$4$", gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), True)
            ' OrderQuantity is the main quantity times the position quantity, in the position's
            ' unit ComponentPosUnit; for example, 10 * 2.5 = 25.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$5$", DataTypeFunctions.Str(cMainQuantity * oComponentPosRecordset.Item("Quantity").cValue), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$6$", gsStr2Sql(oComponentPosRecordset.Item("ComponentPosUnit").sValue), True)
            ' OrderDecimals is taken from the position's ComponentPosDecimals.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", oComponentPosRecordset.Item("ComponentPosDecimals").lValue, True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$11$", oclientinfo.oClientProperties.lDivisionNr, True)
            ' ParentPPSOrderID is lParentPPSOrderID, while MainPPSOrderID and OrderSubLevel come
            ' from oMainPPSOrder.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$12$", lParentPPSOrderID, True)
            ' IsChangedSubOrder is written as -1 for every order created here.
            sSQLValues = StringFunctions.Replace(sSQLValues, "$14$", -1, True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$15$", oMainPPSOrder.oMember.lProp("PPSOrderID", 0), True)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$16$", oMainPPSOrder.oMember.lProp("CurrentOrderSubLevel", 0), True)

            'Wenn die Position eines übergeordneten Auftrags vorhanden ist 
            'muss das hier gesetzt werden
            If Not oPPSParentPos Is Nothing Then
                ' Same prefix rule as in glCreatePPSOrder: parent prefix, a dot, then its
                ' PosNumber, or just the PosNumber when the prefix is empty.
                sOrderPosPrefix = oPPSParentPos.oMember.sProp("OrderPosPrefix", "")
                If sOrderPosPrefix <> "" Then sOrderPosPrefix = sOrderPosPrefix & "."
                sOrderPosPrefix = sOrderPosPrefix & oPPSParentPos.oMember.sProp("PosNumber", "")
                sSQLValues = StringFunctions.Replace(sSQLValues, "$17$", gsStr2Sql(sOrderPosPrefix), True)
            Else
                sSQLValues = StringFunctions.Replace(sSQLValues, "$17$", gsStr2Sql(""), True)
            End If

            ' Here only columns present in tdComponents are copied, always from the component.
            ' oAddParams is not consulted for column values, only for the defaults and caching
            ' above.
            For Each oFld In oUnitRecordset.Fields
                If oFld.Name <> "CreationDate" And _
                    oFld.Name <> "CreationUser" Then
                    ' (in das Feld "ScrapPercentage" wird in der PPS Funktion nichts eingetragen, 
                    ' in der Bedarffunktion oder Stücklisten Funktion gesetzt)
                    If oComponentRecordset.Fields.bItemExists(oFld.Name) Then
                        ' lProductID is taken from the referenced product's component and drives
                        ' the warehouse and unit lookups below.
                        If oFld.Name = "ProductID" Then lProductID = oComponentRecordset.Fields(oFld.Name).lValue

                        ' Effekt: Felder, die in Stückliste vorhanden sind und nicht übergeben werden
                        ' werden aus der Stückliste genommen. Das heißt, falls der Benutzer Werte 
                        ' manipuliert hat, werden diese auf die alten Werte zurück gestellt.

                        ' default
                        Select Case oFld.Type
                            Case wfEnumDataTypes.wfLong
                                sCurrentValue = gsCStr(oComponentRecordset.Fields(oFld.Name).lValue)
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfDateOnly
                                sCurrentValue = gsDate2Sql(oComponentRecordset.Fields(oFld.Name).dtValue)
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfDateTime
                                sCurrentValue = gsDateTime2Sql(oComponentRecordset.Fields(oFld.Name).dtValue)
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfDouble
                                sCurrentValue = DataTypeFunctions.Str(oComponentRecordset.Fields(oFld.Name).cValue)
                                sCurrentField = oFld.Name
                            Case wfEnumDataTypes.wfString
                                sCurrentValue = gsStr2Sql(oComponentRecordset.Fields(oFld.Name).sValue)
                                sCurrentField = oFld.Name
                            Case Else
                                sCurrentValue = gsStr2Sql(oComponentRecordset.Fields(oFld.Name).sValue)
                                sCurrentField = oFld.Name
                        End Select

                        If sSQLValues <> "" Then
                            sSQLValues = sSQLValues & ","
                            sFieldNames = sFieldNames & ","
                        End If
                        sFieldNames = sFieldNames & sCurrentField
                        sSQLValues = sSQLValues & sCurrentValue

                    End If
                End If
            Next

            'Die WarehouseIn ermitteln
            lWarehouseIn = PPSOrderStockFunctions.glGetWarehouseIn(oclientinfo, lProductID)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$13$", lWarehouseIn, True)

            '--------------------------------------------
            'Die zusätzlichen Mengeneigenschaften bedienen
            lBaseDecimals = DataMethods.glGetDBValue(oclientinfo, "BaseDecimals", "tdProducts", "ProductID=" & lProductID, 0, wfEnumDataSources.wfRDBMS)
            sSQLValues = StringFunctions.Replace(sSQLValues, "$9$", lBaseDecimals, True)

            oUnitRecordset = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductUnits", _
                                                           "ProductID=" & lProductID & " AND Unit=" & _
                                                           gsStr2Sql(oComponentPosRecordset.Item("ComponentPosUnit").sValue), "", "", wfEnumDataSources.wfRDBMS)
            ' No unit row: BaseQuantity equals the computed order quantity, and UnitConversion is
            ' 1.
            If oUnitRecordset.EOF Then
                ' einheiten eraten
                sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", lBaseDecimals, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$8$", 1, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$10$", DataTypeFunctions.Str(cMainQuantity * oComponentPosRecordset.Item("Quantity").cValue), True)
                cResultQuantity = cMainQuantity * oComponentPosRecordset.Item("Quantity").cValue
            Else
                ' einheiten aus produktinofmrationen holen
                sSQLValues = StringFunctions.Replace(sSQLValues, "$7$", oUnitRecordset.Item("UnitDecimals").lValue, True)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$8$", DataTypeFunctions.Str(oUnitRecordset.Item("UnitConversion").cValue), True)
                ' Converts the position-based quantity into the product's base unit; the result
                ' sizes the positions and the start state.
                ProductUnit.gbConvertToBaseUnit(oclientinfo, cMainQuantity * oComponentPosRecordset.Item("Quantity").cValue, oComponentPosRecordset.Item("ComponentPosUnit").sValue, lProductID, cResultQuantity)
                sSQLValues = StringFunctions.Replace(sSQLValues, "$10$", DataTypeFunctions.Str(cResultQuantity), True)
            End If

            ' A 0 result from glDBExecute is treated as a failed insert.
            sSQL = "INSERT tdPPSOrders(" & sFieldNames & ") VALUES(" & sSQLValues & ")"
            If DataMethods2.glDBExecute(oclientinfo, sSQL) = 0 Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden: StücklistenID:") & lComponentID)
                Return 0
            End If

            If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' Set only on the in-memory member, which is handed to position creation; it is not
            ' part of the INSERT.
            oPPSOrder.oMember.Prop("ComponentPosID") = lComponentPosID

            ' Positions are built from lPosComponentID starting at iStartPosIndex, with
            ' oMainPPSOrder as the main order; error texts still name lComponentID.
            If Not PPSOrderPosFunctions.gbCreatePPSOrderPositionsFromComponent(oclientinfo, lPPSOrderID, lPosComponentID, cResultQuantity, 1, oPPSOrder.oPositions, oPPSOrder.oMember, iStartPosIndex, bSetNoStartState, oMainPPSOrder) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden. Beim Erstellen der Positionen ist ein Fehler aufgetreten. StücklistenID:") & lComponentID)
                Return 0
            End If

            ' Starteintrag machen
            ' Starteinträge sind im manuell start Fall immer schon vorhanden
            ' im automatischen Start Fall immer komplett erzeugt
            If Not bSetNoStartState Then
                ' Start state only for a manual start; the order is reloaded so the state sees the
                ' new positions.
                iState = PPSOrderStateFunctions.glGetPPSStateTypeIDStart(oclientinfo)
                oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True)
                If Not PPSOrderStateFunctions.gbSetOrderState(oclientinfo, oPPSOrder, iState, cResultQuantity, True) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht in den Erfasststatus versetzt werden."))
                    Return 0
                End If
            End If

            ' After-event payload including the loaded new order.
            oMovement = New DynamicObject
            oMovement.Prop("ComponentPosID") = lComponentPosID
            oMovement.Prop("MainQuantity") = cMainQuantity
            oMovement.Prop("ParentPPSOrderID") = lParentPPSOrderID
            oMovement.Prop("SetNoStartState") = bSetNoStartState
            oMovement.Prop("MainPPSOrder") = oMainPPSOrder
            oMovement.Prop("PPSParentPos") = oPPSParentPos
            oMovement.Prop("AddParams") = oAddParams
            oMovement.Prop("PPSOrder") = oPPSOrder
            sErrMessage = ""
            If Not gbRaiseAfterEventObject(oclientinfo, "PPS", "CreateSpecialPPSOrder", "", oMovement, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return 0
            End If

            ' Commits the sub-order, its positions and its start state.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)

            Return lPPSOrderID

        Catch ex As Exception
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht angelegt werden: unbekannter Fehler:") & ex.Message)
            Return 0
        End Try
    End Function

    ''' --------------------------------------------------------------
    ''' Funktionsname	:	gbChangePPSOrderQuantity()
    ''' Funktion		:	Ändern der Menge eines Produktionsauftrages
    ''' Parameter		:	oClientInfo				(COM In) 	: wfClientInfo
    ''' 					lPPSOrderID				(In)		: PPSOrderID
    ''' 					cNewQuantity			(In)		: neue Grundmenge des Auftrages
    ''' 					bReduceQuantity			(In)		: Option zur Geltung kommen lassen:
    ''' 															  falls STATUS-NEU schon vorhanden ist 
    ''' 															  keine Mengenänderung zulassen
    ''' Rückgabewert	:	True, falls erfolgreich.
    ''' Beschreibung	:	Die Menge eines Produktionsauftrages kann jederzeit geändert werden.
    ''' 					Dabei werden neben der Auftragsmenge natürlich auch die komplette Stückliste,
    ''' 					die Produktionspläne der Unteraufträge etc. angepasst (die neue Menge wird
    ''' 					einfach auf die untergordneten Positionen durchgerechnet
    ''' --------------------------------------------------------------
    Public Shared Function gbChangePPSOrderQuantity(ByVal oclientinfo As ClientInfo, _
                                                    ByVal lPPSOrderID As Integer, _
                                                    ByVal cNewQuantity As Decimal, _
                                                    ByVal bReduceQuantity As Boolean) As Boolean

        ' Sets both BaseQuantity and OrderQuantity to cNewQuantity, saves, recalculates every
        ' position in oPositions, reloads, and rewrites the start state with the new base
        ' quantity, all in one transaction. bReduceQuantity is only handed on to gbSetOrderState.
        Dim oPPSOrder As New PPSOrder
        Dim oPosition As PPSOrderPos
        Dim iState As Integer

        Try

            ' The transaction starts before loading, so a failed load also rolls back.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)
            ' zunächst Laden des bestehenden PPS Auftrages
            ' Die aktuelle Menge ist in der Grundmengeneinheit (Basismenge)
            ' gespeichert.
            If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True) Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Menge des PPS Auftrages kann nicht geändert werden. (Auftrag laden)."))
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            ' Mengen ersetzen
            oPPSOrder.oMember.Prop("BaseQuantity") = cNewQuantity
            ' Both columns receive the same number and no UnitConversion is applied, so
            ' cNewQuantity is taken as a base-unit value.
            oPPSOrder.oMember.Prop("OrderQuantity") = cNewQuantity

            ' Speichern des Auftrages, um neue Menge einzutragen.
            If Not oPPSOrder.bSave(oclientinfo) Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Menge des PPS Auftrages kann nicht geändert werden. (Auftrag Speichern)."))
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            ' Propagieren der neuen Mengen auf unteordnen Ebenen.
            ' Das Laden des Produktionsauftrages (Positionen) ist nicht nötig,
            ' da bereits die komplette Ebene geladen wurde
            For Each oPosition In oPPSOrder.oPositions

                ' Die Menge in der Unterposition neu berechnen
                If Not PPSOrderPosFunctions.gbRecalcPosQuantity(oclientinfo, oPosition) Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Menge des PPS Auftrages kann nicht geändert werden. (Unterposition ändern)."))
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If

            Next

            ' Wiederherstellen des default Start Status, da ersterer durch die Änderung
            ' der Menge obsolet geworden ist.
            iState = PPSOrderStateFunctions.glGetPPSStateTypeIDStart(oclientinfo)

            ' Gilt nur für Fall manueller Start.
            ' Den Auftrag erneut laden, da oben die Werte neu 
            ' errechnet wurden.
            oPPSOrder.bLoad(oclientinfo, lPPSOrderID, True)


            ' The reloaded order supplies BaseQuantity as the quantity for the rewritten start
            ' state.
            If Not PPSOrderStateFunctions.gbSetOrderState(oclientinfo, oPPSOrder, iState, oPPSOrder.oMember.cProp("BaseQuantity", 0), True, bReduceQuantity) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Menge des PPS Auftrages kann nicht geändert werden. (Start-Status ändern)."))
                Return False
            End If

            ' Commits the new quantity, the recalculated positions and the rewritten start state
            ' together.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)

            Return True

        Catch ex As Exception
            ' There is no Return after the rollback, so the function yields False, the default
            ' value of a Boolean function.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unbekannter Fehler beim Ändern der PPS Auftragsmenge:") & ex.Message)
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
        End Try
    End Function

    ''' --------------------------------------------------------------
    ''' Funktionsname	:	gbChangePPSOrderStartState()
    ''' Funktion		:	Ändern des königlichen (höchsten) Status eines PPS Auftrages
    ''' Parameter		:	oClientInfo as ClientInfo	: wfClientInfo
    ''' 				:	lPPSOrderID	as Long			: PPSOrderID, dessen Start-Status soll geändert werden soll
    ''' 				:	cNewQuantity as Double		: neue Menge (z.B. Plan-Menge)
    ''' 				:	lTargetStateTypeID as Long	: neuer Status:
    '''     			:														1 = Erfassen
    '''														2 = Eingeplant
    ''' Rückgabewert	:	True, falls erfolgreich.
    ''' Bemerkungen 	:	Die Status von der untersten bis zur obersten
    ''' 					Ebene ist gesetzt. Untergeordnete Status dürfen nicht
    ''' 					höher als die übergeordneten Status. Deshalb muss auch
    ''' 					der höchste Status propagiert werden.
    '''
    ''' --------------------------------------------------------------
    Public Shared Function gbChangePPSOrderStartState(ByVal oClientinfo As ClientInfo, _
                                                    ByVal lPPSOrderID As Integer, _
                                                    ByVal cNewQuantity As Decimal, _
                                                    ByVal lTargetStateTypeID As Integer) As Boolean

        ' Rewrites the start states of an order to cNewQuantity by comparing the quantities held
        ' in State1, State2 and State3 of oStates with it. A higher state above the new quantity
        ' either blocks the change or is reset with gbReSetOrderState, after which the lower
        ' states are written anew. Any lTargetStateTypeID other than the created or in-planning
        ' type changes nothing but still commits and returns True. All checks read oStates as
        ' loaded at the start; it is not reloaded after a reset.
        Dim oPPSOrder As New PPSOrder

        Try

            ''----------------------------------------------------
            ''--- Initialisierung
            ''--- Transaktion starten
            ''--- Laden des Produktionsauftrages
            ''----------------------------------------------------

            oClientinfo.oDataConn.gbBeginTrans(oClientinfo)

            ' A failed load rolls back and returns False without adding a message here.
            If Not oPPSOrder.bLoad(oClientinfo, lPPSOrderID, False, True, True) Then
                oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                Return False
            End If

            ''----------------------------------------------------
            ''--- Eigentliche Erstzeugung des Status aus komplett
            ''--- < definierter Auftragsstatus
            ''----------------------------------------------------
            If lTargetStateTypeID = wfEnumPPSStates.wfPPSStateTypeCreated Then
                ' Abschalten des höchsten Status
                If oPPSOrder.oStates.cProp("State3", 0) > 0 Then
                    ' Target Created: a State3 quantity above the new quantity is never reset
                    ' automatically. For example, State3 50 with cNewQuantity 40 is refused.
                    If oPPSOrder.oStates.cProp("State3", 0) > cNewQuantity Then
                        oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag wird nicht automatisch gesetzt werden. Setzen Sie den Status des PPS Auftrags zurück."))
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                        Return False
                    End If
                End If

                ' Abschalten zweitoberer Status
                If oPPSOrder.oStates.cProp("State2", 0) > 0 Then
                    ' A State2 quantity above the new one is reset to the in-planning type; for
                    ' example, State2 60 with cNewQuantity 40 is reset.
                    If oPPSOrder.oStates.cProp("State2", 0) > cNewQuantity Then
                        If Not PPSOrderStateFunctions.gbReSetOrderState(oClientinfo, lPPSOrderID, wfEnumPPSStates.wfPPSStateTypeInPlanning) Then
                            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                            Return False
                        End If
                    End If
                End If

                ' Ändern der Status-Info
                If oPPSOrder.oStates.cProp("State1", 0) > cNewQuantity Then
                    ' Check ob im Status Eingeplant schon Einträge exisitieren
                    ' Falls ja -> keinen Statuswechsel zulassen
                    ' Falls nein -> löschen Einplanung
                    If oPPSOrder.oStates.cProp("State2", 0) > 0 Then
                        ' When State1 exceeds the new quantity and State2, as loaded, is above 0,
                        ' the change is refused; with State2 at 0, State1 is reset to the created
                        ' type instead.
                        oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag wird nicht automatisch geändert. Setzen Sie den Status des PPS Auftrags zurück."))
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                        Return False
                    End If

                    If Not PPSOrderStateFunctions.gbReSetOrderState(oClientinfo, lPPSOrderID, wfEnumPPSStates.wfPPSStateTypeCreated) Then
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                        Return False
                    End If

                End If

                ' Anpassung der Erfasststatusmenge
                If Not PPSOrderStateFunctions.gbSetOrderState(oClientinfo, oPPSOrder, wfEnumPPSStates.wfPPSStateTypeCreated, cNewQuantity, True, False) Then
                    ' The created state is written anew with cNewQuantity after any resets above.
                    oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag konnte nicht in den Erfasststatus versetzt werden."))
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                    Return False
                End If
            End If

            ''----------------------------------------------------
            ''--- Eigentliche Erstzeugung des Status aus komplett
            ''--- < definierter Auftragsstatus
            ''----------------------------------------------------
            If lTargetStateTypeID = wfEnumPPSStates.wfPPSStateTypeInPlanning Then
                ' Abschalten des höchsten Status
                If oPPSOrder.oStates.cProp("State3", 0) > 0 Then
                    ' Target InPlanning: the same refusal applies when State3 lies above the new
                    ' quantity.
                    If oPPSOrder.oStates.cProp("State3", 0) > cNewQuantity Then
                        oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag wird nicht automatisch geändert. Setzen Sie den Status des PPS Auftrags zurück."))
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                        Return False
                    End If
                End If

                ' Abschalten zweitoberer Status
                If oPPSOrder.oStates.cProp("State2", 0) > 0 Then
                    ' A State2 above the new quantity is reset only when no State3 quantity exists
                    ' at all.
                    If oPPSOrder.oStates.cProp("State2", 0) > cNewQuantity Then
                        If oPPSOrder.oStates.cProp("State3", 0) > 0 Then
                            oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag wird nicht automatisch geändert. Setzen Sie den Status des PPS Auftrags zurück."))
                            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                            Return False
                        End If
                        If Not PPSOrderStateFunctions.gbReSetOrderState(oClientinfo, lPPSOrderID, wfEnumPPSStates.wfPPSStateTypeInPlanning) Then
                            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                            Return False
                        End If
                    End If
                End If

                ' Ändern der Status-Info
                If oPPSOrder.oStates.cProp("State1", 0) > cNewQuantity Then
                    ' Unlike the Created branch, a too-large State1 is reset here without checking
                    ' State2.
                    If Not PPSOrderStateFunctions.gbReSetOrderState(oClientinfo, lPPSOrderID, wfEnumPPSStates.wfPPSStateTypeCreated) Then
                        oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                        Return False
                    End If
                End If

                ' Beginnen erstes Erfasst-Eintrag
                If Not PPSOrderStateFunctions.gbSetOrderState(oClientinfo, oPPSOrder, wfEnumPPSStates.wfPPSStateTypeCreated, cNewQuantity, True, False) Then
                    ' Both states are then written with cNewQuantity, the created state first and
                    ' the in-planning state second.
                    oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag konnte nicht in den Erfasststatus versetzt werden."))
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                    Return False
                End If

                ' Beginnen erstes Eingeplant-Eintrag
                If Not PPSOrderStateFunctions.gbSetOrderState(oClientinfo, oPPSOrder, wfEnumPPSStates.wfPPSStateTypeInPlanning, cNewQuantity, True, False) Then
                    oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag konnte nicht in den Eingeplantstatus versetzt werden."))
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                    Return False
                End If

            End If

            ' Also reached when lTargetStateTypeID matches neither branch, committing an unchanged
            ' order.
            oClientinfo.oDataConn.gbCommitTrans(oClientinfo)

            Return True

        Catch ex As Exception
            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
            oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Der PPS Auftrag konnte nicht geändert werden: unbekannter Fehler:") & ex.Message)
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------
    ''' Funktionsname	:	gbDeletePPSOrder()
    ''' Funktion		:	Löschen eines Produktionsauftrages, seiner Unteraufträge sowie
    ''' 					aller Angebote, Sub-Aufträge etc.
    ''' Parameter		:	oClientInfo			(COM In) 	: wfClientInfo
    ''' 					lPPSOrderID			(In)		: PPSOrderID
    ''' Rückgabewert	:	True, falls erfolgreich.
    ''' Beschreibung	:	Bevor der Auftrag selbst gelöscht werden kann, müssen seine
    ''' 					Produktionsstruktur gelöscht sowie alle anderen Löschungen
    ''' 					(Angebote, Bestellungen etc.) durchgeführt werden.
    ''' --------------------------------------------------------------
    Public Shared Function gbDeletePPSOrder(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Boolean
        ' The default deletes the whole sub-order tree as well.
        Return gbDeletePPSOrder(oclientinfo, lPPSOrderID, True)
    End Function

    ''' <summary>
    ''' Deletes one order and, with bWithSubOrders, every order below it in the ParentPPSOrderID
    ''' tree. Each sub-order is deleted by a recursive call with bWithSubOrders False, since
    ''' mbGetAllPPSOrder has already collected every level. The steps run in this order: optional
    ''' stock reset on positions, sub-orders, work plans, scheduling, both kinds of product
    ''' planning, positions, reservation, optional movement deletion, the state, order and journal
    ''' rows, and finally the links from other positions.
    ''' </summary>
    Public Shared Function gbDeletePPSOrder(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal bWithSubOrders As Boolean) As Boolean

        Try
            Dim colAllOrders As New Collection
            Dim lReservationID As Integer
            Dim sErrMessage As String
            Dim sIDAsString As String
            Dim oPPSOrder As New PPSOrder
            Dim oPos As PPSOrderPos
            Dim oReservation As New Reservation
            Dim oEventParams As New DynamicObject

            ' Before-event payload; handlers of PPS/DeletePPSOrder see the ID and the tree flag.
            oEventParams = New DynamicObject
            oEventParams.Prop("PPSOrderID") = lPPSOrderID
            oEventParams.Prop("WithSubOrders") = bWithSubOrders

            sErrMessage = ""
            ' A veto returns False before the order is loaded or a transaction is opened.
            If Not gbRaiseBeforeEventObject(oclientinfo, "PPS", "DeletePPSOrder", "", oEventParams, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                Return False
            End If

            ' The load happens outside the transaction; a missing order returns False without a
            ' message added here.
            If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID) Then
                Return False
            End If

            ' The transaction spans every step below, including the recursive sub-order deletions.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            ' Löschen des Bestands 
            ' Der Parameter lässt zu, dass umgangen werden kann,
            ' indem er nicht existiert oder auf 0 gesetzt ist.
            If glGetPPSProperty(oclientinfo, "ResetStockOnDelete", 0) = wfEnumBooleanValues.wfTrue Then

                ' löschen aller Bestandsveränderungen in allen Positionen
                For Each oPos In oPPSOrder.oPositions
                    ' With ResetStockOnDelete set to wfTrue, the stock of every position is
                    ' removed first; a missing or 0 setting skips both stock steps.
                    If Not PPSOrderPosFunctions.gbDeletePositionStock(oclientinfo, oPos) Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        Return False
                    End If
                Next

            End If


            ' Löschen der untergeordneten Produktionsaufträge nur
            ' in seiner untergeordneten Struktur
            If bWithSubOrders Then
                ' Ermittelt alle Orders des abhängigen Belegs
                mbGetAllPPSOrder(oclientinfo, lPPSOrderID, colAllOrders)

                ' löschen der Aufträge 
                For Each sIDAsString In colAllOrders
                    ' Each collected ID is deleted without its own sub-orders, because the
                    ' collection already holds every level; any failure rolls back everything.
                    If Not gbDeletePPSOrder(oclientinfo, glCInt(sIDAsString), False) Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        Return False
                    End If
                Next
            End If

            'Löschen des Workplan
            If Not PPSOrderWorkPlanFunctions.gbDeleteWorkplans(oclientinfo, oPPSOrder) Then
                ' Work plans are removed before scheduling and positions.
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            'Löschen der Einplanung
            If Not PPSOrderScheduleFunctions.gbDeleteScheduling(oclientinfo, oPPSOrder) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            ' Löschen der Produktionsteilung von Kapazitäts- und Produktionseinplanung
            If Not PPSOrderProductPlannungFunctions.gbOrderClearProductPlanning(oclientinfo, oPPSOrder, True) Then
                ' Product planning is cleared twice, once with True and once with False, the same
                ' pair of calls gbSetClosed makes.
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            If Not PPSOrderProductPlannungFunctions.gbOrderClearProductPlanning(oclientinfo, oPPSOrder, False) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            ' Löschen aller Positionen
            For Each oPos In oPPSOrder.oPositions
                ' Positions are removed only after the planning data that refers to the order has
                ' been cleared above.
                If Not PPSOrderPosFunctions.gbDeletePosition(oclientinfo, oPos, False) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            Next

            ' A ReservationID of 0 means no reservation; otherwise it is passed to
            ' ReservationFunctions.gbSetAllComplete.
            lReservationID = oPPSOrder.oMember.lProp("ReservationID", 0)

            ' Reservierung losen
            If Not lReservationID = 0 Then
                If Not ReservationFunctions.gbSetAllComplete(oclientinfo, lReservationID) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            End If

            ' Löschen der Bestandsveränderungen aus AQuantity und Bestandsänderungsbuch
            ' abhängig von der Property "ResetStockOnDelete",die auf True gesetzt sein muss
            If glGetPPSProperty(oclientinfo, "ResetStockOnDelete", 0) = wfEnumBooleanValues.wfTrue Then
                ' Stock movements of the order are removed only under the same ResetStockOnDelete
                ' setting as the position stock.
                If Not PPSOrderConfirmStockFunctions.gbDeleteMovements(oclientinfo, lPPSOrderID, -1) Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
            End If

            ' Entfernen des Staus
            DataMethods2.glDBDelete(oclientinfo, "tdPPSJournalOrderStates", "PPSOrderID=" & lPPSOrderID)

            ' Entfernen des Auftrags
            DataMethods2.glDBDelete(oclientinfo, "tdPPSOrders", "PPSOrderID=" & lPPSOrderID)

            ' Entfernen des PPS Auftrags aus den Stati
            DataMethods2.glDBDelete(oclientinfo, "tdPPSOrderStates", "PPSOrderID=" & lPPSOrderID)

            ' Entfernen Verknüpfung mit Subauftrag aus Position
            DataMethods2.glDBUpdate(oclientinfo, "tdPPSOrderPositions", "PPSSubOrderID=0", "PPSSubOrderID=" & lPPSOrderID)

            ' The raw deletes above remove the journal, order and state rows, and the update
            ' resets PPSSubOrderID to 0 in any position that pointed at this order. The after
            ' event then gets a fresh payload.
            oEventParams = New DynamicObject
            oEventParams.Prop("PPSOrderID") = lPPSOrderID
            oEventParams.Prop("WithSubOrders") = bWithSubOrders

            sErrMessage = ""
            ' An after-event veto still rolls back the entire deletion.
            If Not gbRaiseAfterEventObject(oclientinfo, "PPS", "DeletePPSOrder", "", oEventParams, sErrMessage) Then
                oclientinfo.oErrors.bAdd(sErrMessage)
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If
            '------------------------------------------------------------------
            ' Ende der Löschaktion
            '------------------------------------------------------------------
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
            Return True

        Catch ex As Exception
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Auftrag konnte nicht gelöscht werden: unbekannter Fehler:") & ex.Message)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Abschließen eines Produktionsauftrages
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <param name="lIsClosed"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbSetClosed(ByVal oClientInfo As ClientInfo, _
                                        ByVal lPPSOrderID As Integer, _
                                        ByVal lIsClosed As Integer) As Boolean
        ' Writes lIsClosed into IsClosed and then clears both kinds of product planning for the
        ' order, whatever value lIsClosed has. This method opens no transaction of its own.
        Dim oPPSOrder As PPSOrder
        Try
            oPPSOrder = New PPSOrder
            If Not oPPSOrder.bLoad(oClientInfo, lPPSOrderID) Then Return False
            ' States are loaded into the same object before planning is cleared for it.
            If Not oPPSOrder.bLoadStates(oClientInfo, lPPSOrderID) Then Return False

            ' An update count of 0 is reported as a failure to close.
            If DataMethods2.glDBUpdate(oClientInfo, _
                                    "tdPPSOrders", _
                                    "IsClosed=" & lIsClosed, _
                                    "PPSOrderID=" & lPPSOrderID) = 0 Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Der PPS Auftrag konnte nicht abgeschlossen werden."))
                Return False
            End If

            ' Löschen der Produktionsteilung von Kapazitäts- und Produktionseinplanung
            If Not PPSOrderProductPlannungFunctions.gbOrderClearProductPlanning(oClientInfo, oPPSOrder, True) Then
                Return False
            End If

            If Not PPSOrderProductPlannungFunctions.gbOrderClearProductPlanning(oClientInfo, oPPSOrder, False) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Der PPS Auftrag konnte nicht abgeschlossen werden: unbekannter Fehler:") & ex.Message)
            Return False
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Die Positionsnummer werden neu berechnet. Sollte nuur verwendet werden, wenn neue Positionen 
    ''' eingegeben werden
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbReNumberPositions(ByVal oclientinfo As ClientInfo, _
                                               ByVal lPPSOrderID As Integer) As Boolean

        ' Loads the order and renumbers it with saving switched on.
        Dim oPPSOrder As New PPSOrder

        If Not oPPSOrder.bLoad(oclientinfo, lPPSOrderID) Then Return False

        ' Delegates to the overload that also rebuilds the prefixes of the sub-orders.
        Return gbReNumberPositions(oclientinfo, oPPSOrder, True)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Alle untergeordnten Positionen einschließlich der ersten Ebene
    ''' neu nummerieren, wenn die Position hinter dem id übergebenen
    ''' Parameter liegt
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="oPPSOrder"></param>
    ''' <param name="bWithSave"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbReNumberPositions(ByVal oclientinfo As ClientInfo, _
                                               ByVal oPPSOrder As PPSOrder, _
                                               ByVal bWithSave As Boolean) As Boolean
        ' Renumbers the first-level positions 1, 2, 3 in OrderPosIndex, sets PosNumber to each
        ' position's PosIndex, and leaves deeper levels to gbReNumber. It then rebuilds
        ' OrderPosPrefix for every order with this main order, so sub-orders keep matching the
        ' position numbers they hang from. It always returns True.
        Dim oOrderPos As PPSOrderPos
        Dim iCounter As Integer
        Dim oPosRs As Recordset
        Dim oSubPosRs As Recordset

        '----------------------------------------------------
        '--- alle positionen durchlaufen und
        '--- alle untergeordneten Positionen neu nummerieren
        '----------------------------------------------------
        For Each oOrderPos In oPPSOrder.oPositions
            ' iCounter starts at 0, so the first position gets OrderPosIndex 1.
            iCounter = iCounter + 1
            oOrderPos.oMember.Prop("OrderPosIndex") = iCounter
            ' PosNumber mirrors PosIndex, not the running counter; positions with PosIndex 10 and
            ' 20 keep numbers 10 and 20 while their OrderPosIndex becomes 1 and 2.
            oOrderPos.oMember.Prop("PosNumber") = oOrderPos.oMember.lProp("PosIndex", 0)
            ' bWithSave is passed on unchanged, along with the counter and the new PosNumber.
            oOrderPos.gbReNumber(oclientinfo, iCounter, oOrderPos.oMember.sProp("PosNumber", ""), bWithSave)
        Next

        Dim lMainPPSOrderID As Integer

        lMainPPSOrderID = oPPSOrder.oMember.lProp("MainPPSOrderID", 0)

        ' A top-level order has MainPPSOrderID 0 and serves as its own main order.
        If lMainPPSOrderID = 0 Then lMainPPSOrderID = oPPSOrder.oMember.lProp("PPSOrderID", 0)

        If Not lMainPPSOrderID = 0 Then

            ' All orders whose MainPPSOrderID is the main order, that is, the sub-orders of this
            ' tree.
            oPosRs = DataMethods.grsGetDBRecordset(oclientinfo, "PPSOrderID", "tdPPSOrders", "MainPPSOrderID=" & lMainPPSOrderID, "", "", wfEnumDataSources.wfRDBMS)
            While Not oPosRs.EOF
                ' Finds the position that links to this sub-order through PPSSubOrderID, joined
                ' with its order and sorted by OrderSubLevel; only the first row is used.
                oSubPosRs = DataMethods.grsGetDBRecordset(oclientinfo, "OrderPosPrefix,PosNumber", "tdPPSOrderPositions inner join tdPPSOrders on tdPPSOrderPositions.PPSOrderID = tdPPSOrders.PPSOrderID", "PPSSubOrderID =" & oPosRs.Item("PPSOrderID").lValue, "", "OrderSubLevel", wfEnumDataSources.wfRDBMS)
                If Not oSubPosRs.EOF Then
                    Dim sPrefix As String

                    ' Prefix of the linking position plus its PosNumber; for example, "2" and "5"
                    ' give "2.5", and an empty prefix with "5" gives "5". The result is written
                    ' into the sub-order's OrderPosPrefix.
                    sPrefix = oSubPosRs.Item("OrderPosPrefix").sValue

                    If sPrefix <> "" Then sPrefix = sPrefix & "."

                    sPrefix = sPrefix & oSubPosRs.Item("PosNumber").sValue

                    DataMethods2.glDBUpdate(oclientinfo, _
                             "tdPPSOrders", _
                             "OrderPosPrefix=" & gsStr2Sql(sPrefix), _
                             "PPSOrderID=" & oPosRs.Item("PPSOrderID").lValue)

                End If

                ' Sub-orders without a linking position are left unchanged.
                oPosRs.MoveNext()

            End While
        End If

        Return True

    End Function
    ''---------------------------------------------------------------------------------
    '' --------------------------------------------------------------
    '' Funktionsname	:	gbSetPPSProperty()
    '' Funktion		:	Setzt oder löscht einen Eintrag in der PPS Property-Tabelle
    ''---------------------------------------------------------------------------------
    Public Shared Function gbSetPPSProperty(ByVal oclientinfo As ClientInfo, _
                                            ByVal sPropertyName As String, _
                                            ByVal sPropertyValue As String) As Boolean

        ' Stores a setting in tdPPSGeneralProperties: an empty value deletes the row, an existing
        ' name is updated, and any other name is inserted. The session cache is not touched, so a
        ' value cached by gbCachePPSProperty under the same name keeps winning in
        ' gsGetPPSProperty. It returns True whatever the database calls report.
        Dim sWhere As String
        Dim sSQL As String

        ''----------------------------------------------------
        ''--- Setztabelle abfragen
        ''----------------------------------------------------
        sWhere = "PropertyName=" & gsStr2Sql(sPropertyName)
        If sPropertyValue = "" Then
            DataMethods2.glDBDelete(oclientinfo, "tdPPSGeneralProperties", sWhere)

        ElseIf DataMethods.gbDBExists(oclientinfo, "PropertyName", "tdPPSGeneralProperties", sWhere, wfEnumDataSources.wfRDBMS) Then
            sSQL = "PropertyValue=" & gsStr2Sql(sPropertyValue)
            DataMethods2.glDBUpdate(oclientinfo, "tdPPSGeneralProperties", sSQL, sWhere)
        Else
            sSQL = "INSERT INTO tdPPSGeneralProperties(PropertyName,PropertyValue) " & _
                   " VALUES (" & gsStr2Sql(sPropertyName) & "," & gsStr2Sql(sPropertyValue) & ")"
            DataMethods2.glDBExecute(oclientinfo, sSQL)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes into the PPSGeneralProperties section of the session cache, the place
    ''' gsGetPPSProperty checks first; the database table is not changed.
    ''' </summary>
    Public Shared Function gbCachePPSProperty(ByVal oclientinfo As ClientInfo, ByVal sPropertyName As String, ByVal sPropertyValue As String) As Boolean
        Return oclientinfo.oSessionCache.gbSetValue("PPSGeneralProperties", "PropertyValue", sPropertyName, sPropertyValue)
    End Function

    ''---------------------------------------------------------------------------------
    '' --------------------------------------------------------------
    '' Funktionsname	:	glGetPPSProperty()
    '' Funktion		:	Liest aus der PPS Collection oder PPS Property-Tabelle die 
    ''					eingetragene Nummer aus.
    ''---------------------------------------------------------------------------------
    Public Shared Function glGetPPSProperty(ByVal oclientinfo As ClientInfo, ByVal sPropertyName As String) As Integer
        ' A setting missing from both cache and table becomes 0.
        Return DataTypeFunctions.glCInt(glGetPPSProperty(oclientinfo, sPropertyName, 0))
    End Function

    ''' <summary>
    ''' lDefault is passed as text and the result is converted by glCInt, so a stored text is turned
    ''' into an integer by that function's rules.
    ''' </summary>
    Public Shared Function glGetPPSProperty(ByVal oclientinfo As ClientInfo, ByVal sPropertyName As String, ByVal lDefault As Integer) As Integer
        Return DataTypeFunctions.glCInt(gsGetPPSProperty(oclientinfo, sPropertyName, CStr(lDefault)))
    End Function

    Public Shared Function gsGetPPSProperty(ByVal oclientinfo As ClientInfo, ByVal sPropertyName As String) As String
        ' Empty text when neither the cache nor the table has the setting.
        Return gsGetPPSProperty(oclientinfo, sPropertyName, "")
    End Function

    ''' <summary>
    ''' A cached entry wins and is returned even when it is empty. sDefault applies only on the
    ''' database path, which goes through gsGetDBValueCache.
    ''' </summary>
    Public Shared Function gsGetPPSProperty(ByVal oclientinfo As ClientInfo, ByVal sPropertyName As String, ByVal sDefault As String) As String

        ' Schauen, ob Eintrag in Collection existiert
        If oclientinfo.oSessionCache.gbExistsValue("PPSGeneralProperties", "PropertyValue", sPropertyName) Then
            ' On a cache hit, sDefault is ignored and "" is the fallback.
            Return oclientinfo.oSessionCache.gsGetValue("PPSGeneralProperties", "PropertyValue", sPropertyName, "")
        Else
            ' Nein, also Datenbank befragen

            Return DataMethods.gsGetDBValueCache(oclientinfo, "PropertyValue", "tdPPSGeneralProperties", "PropertyName=" & gsStr2Sql(sPropertyName), sDefault, wfEnumDataSources.wfRDBMS)

        End If
    End Function

    ''---------------------------------------------------------------------------------
    '' --------------------------------------------------------------
    '' Funktionsname	:	gbIsChiefOrder()
    '' Funktion		:	im Falle einer n-fach PriorityID Schachtelung bekommt man 
    ''								TRUE , wenn er der oberste ist; FALSE sonst.
    '' Beschreibung	:	Im Falle einer n-fach PriorityID Schachtelung wird TRUE 
    '' 								nur dann zurück gegeben, wenn es der oberste ist; 
    ''                              sonst gibt es FALSE.
    '' Parameter		:	
    ''					oClientInfo 	(ByVal) 	: Client-Info
    ''					lPriorityID 	(ByVal) 	: Long	
    ''---------------------------------------------------------------------------------
    Public Shared Function gbIsChiefOrder(ByVal oclientinfo As ClientInfo, ByVal lPriorityID As Integer) As Boolean

        ''----------------------------------------------------
        ''--- Collection schon mal geprüft???
        ''----------------------------------------------------
        If oclientinfo.oSessionCache.gbExistsValue("PPSGeneralCache", "IsChiefOrder", DataTypeFunctions.gsCStr(lPriorityID)) Then
            ' Cached answer for this priority, stored as text and converted by gbCBool.
            Return DataTypeFunctions.gbCBool(oclientinfo.oSessionCache.gsGetValue("PPSGeneralCache", "IsChiefOrder", DataTypeFunctions.gsCStr(lPriorityID), "0"))
        Else

            Dim bResult As Boolean

            ' A missing priority row yields "0" and thus False. This branch does not write its
            ' answer into the PPSGeneralCache section.
            bResult = DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oclientinfo, "IsChiefOrder", "tdProductionPriorities", "PriorityID=" & lPriorityID, "0", wfEnumDataSources.wfRDBMS))

            Return bResult
        End If
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''  Ermitteln des Termins nach dem in der Property "DefaultSchedulig" eingestellten Zeitraum
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gdtGetPPSOrderNextStartdate(ByVal oclientinfo As ClientInfo) As Date
        ' Ermitteln des Termins nach dem in der Property "DefaultSchedulig" eingestellten Zeitraum
        Dim sNextScheduling As String

        ' DefaultScheduling is read as text; only the values listed below count as day offsets.
        sNextScheduling = gsGetPPSProperty(oclientinfo, "DefaultScheduling")

        Select Case sNextScheduling
            Case "0",
                 "1",
                 "2",
                 "3",
                 "7"

                ' "3" gives today plus 3 days, and "0" gives today.
                Return Date.Today.AddDays(DataTypeFunctions.glCInt(sNextScheduling))
            Case Else
                ' An empty, missing or any other value, for example "5", gives today.
                Return Date.Today
        End Select
    End Function


    Public Shared Function gbGetUsePPSOrders(ByVal oClientinfo As ClientInfo) As Boolean
        ' True only when UsePPSOrders equals wfTrue; a missing setting reads as 0.
        Return (glGetPPSProperty(oClientinfo, "UsePPSOrders") = wfEnumBooleanValues.wfTrue)
    End Function

    Public Shared Function glGetStockMovementTypeRemove(ByVal oClientinfo As ClientInfo) As Integer

        ' Fixed value; the client info is not used.
        Return 18

    End Function

    Public Shared Function glGetStockMovementTypeAdd(ByVal oClientinfo As ClientInfo) As Integer

        ' Fixed value; the client info is not used.
        Return 19

    End Function

    Public Shared Function gsGetPPSSubClause(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal bWithSubOrders As Boolean) As String
        ' Delegates with an empty prefix, so the clause starts directly with PPSOrderID.
        Return gsGetPPSSubClause(oclientinfo, lPPSOrderID, bWithSubOrders, "")
    End Function

    ''' <summary>
    ''' Builds a WHERE fragment for one order or, with bWithSubOrders, for it and every order below
    ''' it in the ParentPPSOrderID tree. For example, order 5 with sub-orders 7 and 9 and prefix
    ''' "t." yields t.PPSOrderID in (...) listing 5, 7 and 9; without sub-orders it yields
    ''' t.PPSOrderID=5.
    ''' </summary>
    Public Shared Function gsGetPPSSubClause(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal bWithSubOrders As Boolean, ByVal sPrefix As String) As String

        Dim colAllOrders As New Collection

        If bWithSubOrders Then
            Dim sCurrentOrder As String
            Dim sOrders As String = ""
            ' Ermittelt alle Orders des abhängigen Belegs
            colAllOrders.Add(CStr(lPPSOrderID), CStr(lPPSOrderID), -1, -1)
            ' The order itself is added before the tree walk, so the list is never empty.
            mbGetAllPPSOrder(oclientinfo, lPPSOrderID, colAllOrders)
            ' Aufbauen der Liste der Aufträge 
            For Each sCurrentOrder In colAllOrders
                If Not sOrders = "" Then sOrders = sOrders & ","
                sOrders = sOrders & sCurrentOrder
            Next
            gsGetPPSSubClause = sPrefix & "PPSOrderID in (" & sOrders & ")"
        Else
            gsGetPPSSubClause = sPrefix & "PPSOrderID=" & lPPSOrderID
        End If

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Ermitteln der ComponentID 
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <param name="lVariantID"></param>
    ''' <param name="lVersionID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function glGetComponentID(ByVal oClientInfo As ClientInfo, _
                                            ByVal lProductID As Integer, _
                                            ByVal lVariantID As Integer, _
                                            ByVal lVersionID As Integer) As Integer

        ' With a version ID, the exact version row is read; with 0, the Status=1 row for the
        ' product and variant is taken. No match returns 0.
        If lVersionID <> 0 Then
            Return DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & lProductID & " AND VariantID=" & lVariantID & " AND VersionID=" & lVersionID, 0, wfEnumDataSources.wfRDBMS)
        Else
            Return DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & lProductID & _
                                            " AND VariantID=" & lVariantID & " AND Status=1", 0, wfEnumDataSources.wfRDBMS)
        End If
    End Function


    Public Shared Function gcGetOrderScrapFactor(ByVal oClientInfo As ClientInfo, ByVal lPPSOrderID As Integer) As Decimal

        Dim oPPSOrder As New PPSOrder

        ' No order means no scrap adjustment, so the factor is 1.
        If lPPSOrderID = 0 Then
            Return 1
        End If

        oPPSOrder.bLoad(oClientInfo, lPPSOrderID, True, False)

        Return gcGetOrderScrapFactor(oClientInfo, oPPSOrder)
    End Function


    ''' <summary>
    ''' Returns the factor by which quantities grow for expected scrap. With AddScrapQuantity on and
    ''' a ScrapPercentage of 5 it is (100 + 5) / 100 = 1.05; otherwise it is 1. This is the same
    ''' add-on glCreatePPSOrder applies to the ordered quantity.
    ''' </summary>
    Public Shared Function gcGetOrderScrapFactor(ByVal oClientInfo As ClientInfo, ByVal oPPSOrder As PPSOrder) As Decimal

        Dim gParam_lAddScrapQuantity As Integer


        gParam_lAddScrapQuantity = glGetPPSProperty(oClientInfo, "AddScrapQuantity")

        If gParam_lAddScrapQuantity = wfEnumBooleanValues.wfTrue Then
            If oPPSOrder.oMember.cProp("ScrapPercentage", 0) <> 0 Then
                gcGetOrderScrapFactor = (100 + oPPSOrder.oMember.cProp("ScrapPercentage", 0)) / 100
            Else
                gcGetOrderScrapFactor = 1
            End If
        Else
            gcGetOrderScrapFactor = 1

        End If

        Return gcGetOrderScrapFactor

    End Function

    Public Shared Function gsGetComponentPrintHTML(ByVal oClientInfo As ClientInfo, _
                                                ByVal lSalesOrderPosID As Integer, _
                                                ByVal lProductID As Integer, _
                                                ByVal lVariantID As Integer, _
                                                ByVal cQuantity As Decimal, _
                                                ByVal lPPSOrderCreated As Integer, _
                                                ByVal bCheckPrintable As Boolean) As String

        ' Builds an HTML table of the production structure for a sales order position. If an order
        ' already exists for lSalesOrderPosID, its stored positions are printed by
        ' gbGetPPSOrderPosPrintHTML. Otherwise the component of the product's main variant is
        ' flattened for cQuantity by gcolGetPlainComponentMembers and printed row by row. Errors
        ' are logged and give an empty text.
        Dim sHTML As New FastString

        Try

            Dim lPPSOrderID As Integer
            Dim lComponentID As Integer
            Dim sLevelFront As String
            Dim sLevelBack As String
            Dim oSummarysCol As Collection
            Dim oRec As DynamicObject
            Dim oPPSOrder As PPSOrder

            ' An order linked to this sales order position takes priority over the component
            ' structure.
            lPPSOrderID = DataMethods.glGetDBValue(oClientInfo, "PPSOrderID", _
                                                        "tdPPSOrders", _
                                                        "SalesOrderPosID=" & lSalesOrderPosID, _
                                                        0, wfEnumDataSources.wfRDBMS)

            ' The given variant is replaced by the product's main variant before the component
            ' lookup.
            lVariantID = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, lProductID, lVariantID)



            If lPPSOrderID = 0 Then

                ' A variant of 0 selects the component by product and Status=1 alone; otherwise by
                ' product, variant and Status=1.
                If Not lVariantID = 0 Then
                    ' Das Produkt hat mehrere Varianten und das Produkt ist freigegeben
                    lComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & lProductID & _
                                                            " AND VariantID=" & lVariantID & _
                                                            " AND Status=1", 0, wfEnumDataSources.wfRDBMS)
                Else
                    lComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & lProductID & " AND Status=1", 0, wfEnumDataSources.wfRDBMS)
                End If

                ' Without a component, no table is appended.
                If Not lComponentID = 0 Then

                    oSummarysCol = BusinessTasks.Manufacturing.Components.Functions.gcolGetPlainComponentMembers( _
                                                             oClientInfo, _
                                                             lComponentID, _
                                                             cQuantity, _
                                                             wfEnumComponentPosTypes.wfComponentPosTypeArticle, _
                                                             True, _
                                                             False, _
                                                             bCheckPrintable)

                    sHTML.bAppend("<TABLE width=100% height=100% cellpadding=0 cellspacing=0 border=0>")

                    For Each oRec In oSummarysCol

                        ' Rows with ComponentPosTypeID 1 are wrapped in <B> tags; all others print
                        ' plain.
                        If oRec.lProp("ComponentPosTypeID", 0) = 1 Then
                            ' Hervorhebung einer
                            ' Stücklistenüberschrift
                            sLevelBack = "</B>"
                            sLevelFront = "<B>"
                        Else
                            sLevelBack = ""
                            sLevelFront = ""
                        End If

                        ' Produktionsstruktur
                        'Ebene
                        sHTML.bAppend("<TR>")
                        ' Ebene
                        sHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sLevelFront)
                        ' Each row has five cells: level, reference number, description, quantity
                        ' and translated unit; an empty reference number prints as a non-breaking
                        ' space.
                        sHTML.bAppend(oRec.sProp("Level", ""))
                        sHTML.bAppend(sLevelBack & "</NOBR></TD>")

                        ' ReferenceNumber
                        sHTML.bAppend("<TD class=""clsComb"" ><NOBR>" & sLevelFront)
                        If oRec.sProp("ReferenceNumber", "") = "" Then
                            sHTML.bAppend("&nbsp;")
                        Else
                            sHTML.bAppend(oRec.sProp("ReferenceNumber", ""))
                        End If
                        sHTML.bAppend(sLevelBack & "</NOBR></TD>")

                        ' Beschreibung
                        sHTML.bAppend("<TD width=""*"" class=""clsComb"" >" & sLevelFront)
                        sHTML.bAppend(oRec.sProp("DescriptionText", ""))
                        sHTML.bAppend(sLevelBack & "</TD>")

                        ' Menge
                        sHTML.bAppend("<TD align=""right"" class=""clsComb"" ><NOBR>" & sLevelFront)
                        sHTML.bAppend(oRec.sProp("CalcQuantity", ""))
                        sHTML.bAppend(sLevelBack & "</NOBR></TD>")

                        ' Einheit
                        sHTML.bAppend("<TD  class=""clsComb"" ><NOBR>&nbsp;" & sLevelFront)
                        sHTML.bAppend(gsTranslate(oClientInfo, oRec.sProp("ComponentPosUnit", "")))
                        sHTML.bAppend(sLevelBack & "</NOBR></TD>")

                        sHTML.bAppend("</TR>")
                    Next

                    sHTML.bAppend("</TABLE>")
                End If
            Else

                oPPSOrder = New PPSOrder
                ' das Laden ganzkurz, da die Order schon in die datenbank eingetragen sind
                oPPSOrder.bLoad(oClientInfo, lPPSOrderID)

                ' An existing order prints its stored positions with cQuantity; a failure there
                ' returns an empty text.
                sHTML.bAppend("<TABLE width=100% height=100% cellpadding=0 cellspacing=0 border=0>")
                If Not PPSOrderPosFunctions.gbGetPPSOrderPosPrintHTML(oClientInfo, oPPSOrder.oPositions, sHTML, "", cQuantity) Then Return ""

                sHTML.bAppend("</TABLE>")
            End If

            Return sHTML.sString

        Catch ex As Exception
            ' Errors are logged as a system event, not added to oErrors.
            oClientInfo.LogSysEvent("Unbekannter Fehler gsGetComponentPrintHTML:" & ex.Message)
            Return ""
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisieren eines PPS Auftrags.mit der angegebenen ID
    ''' Sollte ein Produktionsauftrag geladen werden, dessen LockMode 100 ist 
    ''' kann mit dieser Funktion der LockMode zurückgesetzt werden
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbResetPPSOrderLock(ByVal oClientInfo As ClientInfo, _
                                               ByVal lPPSOrderID As Integer) As Boolean

        Dim oPPSOrder As New PPSOrder

        ' Clears LockMode to 0 by loading, changing and saving the order; a failed load or save
        ' returns False.
        If Not oPPSOrder.bLoad(oClientInfo, lPPSOrderID, True) Then
            Return False
        End If

        oPPSOrder.oMember.Prop("LockMode") = 0

        If Not oPPSOrder.bSave(oClientInfo) Then Return False

        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Ermittel aller PPS Aufträge und seiner Unteraufträge,
    ''' unabhängig von seiner Struktur. Gibt ein Colletion zurück, deren
    ''' id der PPSOrderID enthält
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <param name="colAllOrders"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Shared Function mbGetAllPPSOrder(ByVal oclientinfo As ClientInfo, _
                                             ByVal lPPSOrderID As Integer, _
                                             ByRef colAllOrders As Collection) As Boolean
        ' Collects every order below lPPSOrderID through ParentPPSOrderID, depth first: each child
        ' is added only after the recursion into it returns. The starting order itself is not
        ' added. colAllOrders is shared across all recursion levels and holds the IDs as text.
        Try
            ' An ID of 0 ends the walk without adding anything.
            If lPPSOrderID = 0 Then Return True

            Dim oRs As Recordset

            oRs = DataMethods.grsGetDBRecordset(oclientinfo, "PPSOrderID", "tdPPSOrders", "ParentPPSOrderID=" & lPPSOrderID, "", "", wfEnumDataSources.wfRDBMS)

            While Not oRs.EOF
                If Not mbGetAllPPSOrder(oclientinfo, oRs.Item("PPSOrderID").lValue, colAllOrders) Then Return False
                colAllOrders.Add(oRs.Item("PPSOrderID").sValue, oRs.Item("PPSOrderID").sValue, -1, -1)
                oRs.MoveNext()
            End While

            Return True
        Catch ex As Exception
            ' An exception at any level is reported and gives False, which the caller sees from
            ' the outermost call.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler beim Erstellen der Auftragsliste:") & ex.Message)
            Return False
        End Try
    End Function

End Class
