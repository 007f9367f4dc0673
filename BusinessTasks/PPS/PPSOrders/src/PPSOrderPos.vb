' Keeps one production order position as a set of column values in oMember, and reads and writes
' it in the tdPPSOrderPositions table together with its child positions, states, times and costs.
' bLoad fills oMember from a recordset and then loads the rows whose ParentPosID points at this
' position, so one call on a top position can build the whole tree in oPositions. bInsert and
' bSave check the values and fill in derived fields such as PosIndex, base quantities and external
' production defaults. They then write oMember through generic insert and update expression
' builders. gbReNumber walks the loaded tree depth first to assign running indexes and dotted
' position numbers, so the tree must be loaded before it is called. Several read-only properties
' query related data, such as removed stock or external production flags, each time they are read.
Option Strict Off
Option Explicit On
Imports dorrador.Sys.Data
Public Class PPSOrderPos

#Region "Member"

    ''' <summary>
    ''' Backing field for oMember: holds the position's values keyed by column name, filled from
    ''' tdPPSOrderPositions by bLoad and written back by bInsert and bSave.
    ''' </summary>
    Private moMember As Sys.Tools.DynamicObject
    ''' <summary>
    ''' Backing field for oStates: holds the tdPPSOrderPosStates row once bLoadStates finds one, and
    ''' stays as it was when no row exists.
    ''' </summary>
    Private moStates As Sys.Tools.DynamicObject

    ''' <summary>
    ''' Created on first access, so callers never get Nothing, even before any load.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If (moMember Is Nothing) Then moMember = New Sys.Tools.DynamicObject
            Return moMember
        End Get
    End Property
    ''' <summary>
    ''' Child positions. bLoad appends each loaded sub-position here, and gbReNumber and bLoadStates
    ''' walk them recursively.
    ''' </summary>
    Private moPositions As PPSOrderPositions
    Public ReadOnly Property oPositions() As PPSOrderPositions
        Get
            If (moPositions Is Nothing) Then moPositions = New PPSOrderPositions
            Return moPositions
        End Get
    End Property
    Public ReadOnly Property oStates() As Sys.Tools.DynamicObject
        Get
            If (moStates Is Nothing) Then moStates = New Sys.Tools.DynamicObject
            Return moStates
        End Get
    End Property

    ''' <summary>
    ''' Time entries appended by bLoadTimes. The object is created lazily like the other
    ''' collections.
    ''' </summary>
    Private moTimes As PPSOrderPosTimes
    Public ReadOnly Property oTimes() As PPSOrderPosTimes
        Get
            If (moTimes Is Nothing) Then moTimes = New PPSOrderPosTimes
            Return moTimes
        End Get
    End Property

    ''' <summary>
    ''' Cost entries appended by bLoadCosts.
    ''' </summary>
    Private moCosts As PPSOrderPosCosts
    Public ReadOnly Property oCosts() As PPSOrderPosCosts
        Get
            If (moCosts Is Nothing) Then moCosts = New PPSOrderPosCosts
            Return moCosts
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the ComponentPosTypeID entry of oMember directly, so the value set here
    ''' decides which quantity and external production branches bInsert runs.
    ''' </summary>
    Property lComponentPosTypeID() As PPSEnums.wfEnumPPSOrderPosTypes
        Get
            lComponentPosTypeID = oMember.lProp("ComponentPosTypeID")
        End Get
        Set(value As PPSEnums.wfEnumPPSOrderPosTypes)
            oMember.Prop("ComponentPosTypeID") = value
        End Set
    End Property

#End Region 'Member

#Region "Other"

    ''' <summary>
    ''' Stored under ReferenceIsFixed in oMember, so bInsert and bSave write it with the rest of the
    ''' position.
    ''' </summary>
    Property lReferenceIsFixed() As PPSEnums.wfEnumPPSOrderReferenceIsFixed
        Get
            lReferenceIsFixed = oMember.lProp("ReferenceIsFixed")
        End Get
        Set(value As PPSEnums.wfEnumPPSOrderReferenceIsFixed)
            oMember.Prop("ReferenceIsFixed") = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property, so pos(clientInfo) returns it. Each read queries the Quantity in
    ''' tdPPSJournalStocks for this product, variant, order and position through the cached data
    ''' source. The result is not stored on the object.
    ''' </summary>
    Default Public ReadOnly Property cStockRemoved(oClientinfo As ClientInfo) As Decimal

        Get
            cStockRemoved = gcGetDBValue(oClientinfo, "Quantity", "tdPPSJournalStocks", "ProductID=" & oMember.lProp("ReferenceKeyID") &
                                                                                         " AND MainVariantID=" & oMember.lProp("ReferenceKeyVariantID") &
                                                                                         " AND PPSOrderID=" & oMember.lProp("PPSOrderID") &
                                                                                         " AND PPSOrderPosID=" & oMember.lProp("PPSOrderPosID"),
                                                                                         ,
                                                                                         PublicEnums.wfEnumDataSources.wfCacheDBAccess)
        End Get

    End Property

    ''' <summary>
    ''' Looks up the IsExternalProduction flag of the type stored in ExternalProduction and converts
    ''' it with glCInt. The lookup runs on every read.
    ''' </summary>
    Public ReadOnly Property lIsExternalPos(oclientinfo As ClientInfo) As Integer
        Get
            lIsExternalPos = Sys.Tools.DataTypeFunctions.glCInt(gsGetDBValueCache(oclientinfo, "IsExternalProduction", "tdComponentPosExternalProductionTypes", "ExternalProductionTypeID=" & oMember.lProp("ExternalProduction")))
        End Get

    End Property


    ''' <summary>
    ''' Same lookup as lIsExternalPos, but the added IsInformation=0 condition excludes
    ''' information-only types, so for those no row is found.
    ''' </summary>
    Public ReadOnly Property lIsExternalNoInfoPos(oclientinfo As ClientInfo) As Integer
        Get
            lIsExternalNoInfoPos = Sys.Tools.DataTypeFunctions.glCInt(gsGetDBValueCache(oclientinfo, "IsExternalProduction", "tdComponentPosExternalProductionTypes", "ExternalProductionTypeID=" & oMember.lProp("ExternalProduction") _
                                                    & " AND IsInformation=0"))
        End Get

    End Property

    ''' <summary>
    ''' Decided only from the ExternalProduction value: the three values tested below give False and
    ''' every other value gives True.
    ''' </summary>
    Public ReadOnly Property bShowConfirm(oclientinfo As ClientInfo) As Boolean
        Get
            If oMember.lProp("ExternalProduction") = -1 _
                                                        Or oMember.lProp("ExternalProduction") = 2 _
                                                        Or oMember.lProp("ExternalProduction") = 10 Then 'nicht für Bestellung vorgesehen
                Return False
            End If
            Return True
        End Get

    End Property

    ''' <summary>
    ''' Writes this position as a new row. It checks order and type, fills PosIndex, the creation
    ''' stamp, base quantities and external production defaults in oMember, draws a new
    ''' PPSOrderPosID and runs the INSERT. Failures go to oErrors and return False. Values already
    ''' filled into oMember stay there even when the insert fails.
    ''' </summary>
    Public Overloads Function bInsert(oclientinfo As ClientInfo) As Boolean

        Dim sSql As String
        Dim sFields As String
        Dim sValues As String
        Dim rs As Recordset
        Dim lOrderPosIndex As Integer
        Dim lProductID As Integer
        Dim lPPSOrderID As Integer
        Dim lPPSOrderPosID As Integer
        Dim cBaseQuantity As Decimal
        Dim sBaseUnit As String
        Dim cConversion As Decimal
        Dim lDecimals As Integer

        Try

            sFields = ""
            sValues = ""
            sBaseUnit = ""

            ' Read once here, because PPSOrderID and ReferenceKeyID drive both the checks and the
            ' lookups below.
            lPPSOrderID = oMember.lProp("PPSOrderID")
            lProductID = oMember.lProp("ReferenceKeyID")

            If lPPSOrderID = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da sie keinem Auftrag zugeordnet ist."))
                Return False
            End If

            If oMember.lProp("ComponentPosTypeID") = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da die Position keinen Positionstyp hat."))
                Return False
            End If


            If lPPSOrderID = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da sie keinem Auftrag zugeordnet ist."))
                Return False
            End If

            'fehlenden Index berechnen
            If oMember.lProp("PosIndex") = 0 Then
                ' Only when no index was given: takes the highest PosIndex among siblings with the
                ' same order and parent and adds one. For example, siblings with indexes 1, 2 and
                ' 3 give the new position 4.
                lOrderPosIndex = glGetDBValue(oclientinfo,
                                              "max(PosIndex)",
                                              "tdPPSOrderPositions",
                                              "PPSOrderID=" & lPPSOrderID & " and ParentPosID=" & oMember.lProp("ParentPosID"),
                                              0,
                                              PublicEnums.wfEnumDataSources.wfCacheDBAccess)
                lOrderPosIndex = lOrderPosIndex + 1
                oMember.Prop("PosIndex") = lOrderPosIndex
            End If

            ' Creation date and user are set on every insert and overwrite any values already in
            ' oMember.
            oMember.Prop("CreationDate") = Date.Now
            oMember.Prop("CreationUser") = oclientinfo.oClientProperties.sCurrentUser

            'Mengen umrechnen und Werte neu belegen
            If lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Or
               lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Then

                'Einzelmenge
                If oMember.cProp("ComponentQuantity") = 0 Then
                    ' Each quantity and unit message names the position by PosNumber and
                    ' DescriptionText, so the user can see which position of a larger order was
                    ' rejected.
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da die Position keine Einzelmenge hat:") & " " & oMember.sProp("PosNumber") & " " & oMember.sProp("DescriptionText"))
                    Return False
                End If

                'Positionsmenge
                If oMember.cProp("PosQuantity") = 0 Then
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da die Position keine Menge hat:") & " " & oMember.sProp("PosNumber") & " " & oMember.sProp("DescriptionText"))
                    Return False
                End If

                'Mengeneinheit
                If oMember.sProp("PosUnit") = "" Then
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da die Position keine Mengeneinheit hat:") & " " & oMember.sProp("PosNumber") & " " & oMember.sProp("DescriptionText"))
                    Return False
                End If

                'BasisMengeneinheit
                BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oclientinfo,
                                                    oMember.cProp("PosQuantity"),
                                                    oMember.sProp("PosUnit"),
                                                    lProductID,
                                                    cBaseQuantity,
                                                    sBaseUnit,
                                                    cConversion,
                                                    lDecimals)

                ' The converter fills the four locals with the quantity in the product's base
                ' unit, the unit, the factor and the decimals. These replace any base values
                ' oMember held before.
                oMember.Prop("BaseQuantity") = cBaseQuantity
                oMember.Prop("BaseUnit") = sBaseUnit
                oMember.Prop("BaseDecimals") = lDecimals
                ' A factor of 0 from the converter is stored as 1, so these types never leave
                ' UnitConversion at 0.
                If cConversion <> 0 Then
                    oMember.Prop("UnitConversion") = cConversion
                Else
                    oMember.Prop("UnitConversion") = 1
                End If

                ' The outgoing warehouse is always recomputed from the product, even if oMember
                ' already had a value.
                oMember.Prop("WarehouseOut") = PPSOrderPosFunctions.glGetWarehouseOut(oclientinfo, lProductID)


            End If

            ' Work processes and documents skip unit conversion: quantity and unit are copied
            ' unchanged with factor 1 and 0 decimals, so PosQuantity 5 in h gives BaseQuantity 5
            ' in h. bInsert applies no zero-quantity check to these types.
            If lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Or
                lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument Then
                'bei Arbeitsgängen sind Menge und Basismenge gleich
                oMember.Prop("UnitConversion") = 1
                oMember.Prop("BaseQuantity") = oMember.cProp("PosQuantity")
                oMember.Prop("BaseUnit") = oMember.sProp("PosUnit")
                oMember.Prop("BaseDecimals") = 0
            End If


            ' Takes the external production flag, supplier and product, then the work center, from
            ' the work process in ReferenceKeyID. When a lookup finds no row, the related fields
            ' stay as they are.
            If lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
                'Fremdproduktion
                rs = grsGetDBRecordset(oclientinfo,
                                        "ProductID,SupplierID,AskExternal",
                                        "tdWorkprocessExternalProduction",
                                        "WorkProcessID=" & oMember.lProp("ReferenceKeyID"),
                                        "",
                                        "",
                                        PublicEnums.wfEnumDataSources.wfCacheDBAccess)
                If Not rs.EOF Then
                    If Not oMember.bPropExists("AskExternal") Then
                        'nur wenn nicht vorhanden übertragen
                        'kann sonst nicht überschrieben werden da jedesmal neu eingelesen wird
                        oMember.Prop("AskExternal") = rs.Item("AskExternal").lValue
                    End If
                    If Not oMember.bPropExists("ExternalSupplierID") Then
                        'nur wenn nicht vorhanden übertragen
                        'kann sonst nicht überschrieben werden da jedesmal neu eingelesen wird
                        oMember.Prop("ExternalSupplierID") = rs.Item("SupplierID").lValue
                    End If
                    If Not oMember.bPropExists("ExternalProductID") Then
                        'nur wenn nicht vorhanden übertragen
                        'kann sonst nicht überschrieben werden da jedesmal neu eingelesen wird
                        oMember.Prop("ExternalProductID") = rs.Item("ProductID").lValue
                    End If

                End If

                'Setup
                rs = grsGetDBRecordset(oclientinfo,
                                       "WorkCenterID",
                                       "tdWorkProcesses",
                                       "WorkProcessID=" & oMember.lProp("ReferenceKeyID"),
                                       "",
                                       "",
                                       PublicEnums.wfEnumDataSources.wfCacheDBAccess)
                If Not rs.EOF Then
                    If Not oMember.bPropExists("WorkcenterID") Then
                        'nur wenn nicht vorhanden übertragen
                        'kann sonst nicht überschrieben werden da jedesmal neu eingelesen wird
                        oMember.Prop("WorkcenterID") = rs.Item("WorkCenterID").lValue
                    End If
                End If
            End If

            ' For components the external product is always the component itself, replacing any
            ' earlier value. The supplier defaults to the product's MainSupplier only when
            ' ExternalSupplierID is absent.
            If lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then

                'Lieferant bei externer Produktion
                oMember.Prop("ExternalProductID") = oMember.lProp("ReferenceKeyID")
                rs = grsGetDBRecordset(oclientinfo,
                                            "MainSupplier",
                                            "tdProducts",
                                            "ProductID=" & oMember.lProp("ReferenceKeyID"),
                                            "",
                                            "",
                                            PublicEnums.wfEnumDataSources.wfCacheDBAccess)
                If Not rs.EOF Then
                    If Not oMember.bPropExists("ExternalSupplierID") Then
                        'nur wenn nicht vorhanden übertragen
                        'kann sonst nicht überschrieben werden da jedesmal neu eingelesen wird
                        oMember.Prop("ExternalSupplierID") = rs.Item("MainSupplier").lValue
                    End If

                End If
            End If

            ' The ID is drawn only after all checks pass, so early rejections request none. Any
            ' PPSOrderPosID already in oMember is replaced.
            lPPSOrderPosID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderPositions")
            oMember.Prop("PPSOrderPosID") = lPPSOrderPosID

            ' The condition 1=2 matches no row; the recordset is passed to gbBuildInsertExpression
            ' with oMember to build the field and value lists.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "1=2")

            DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oMember, rs, "", sFields, sValues)

            sSql = "INSERT INTO tdPPSOrderPositions(" & sFields & ") VALUES(" & sValues & ")"

            ' A result of 0 is taken as no row inserted and reported as failure.
            If DataMethods2.glDBExecute(oclientinfo, sSql) = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position konnte nicht eingefügt werden."))
                Return False
            End If

            Return True

        Catch ex As Exception
            ' Any exception, including one from a lookup or the unit conversion, becomes a
            ' translated message plus the exception text, and the caller only sees False.
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen der Position:") & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Saves without recalculating quantities.
    ''' </summary>
    Public Overloads Function bSave(oclientinfo As ClientInfo) As Boolean
        Return bSave(oclientinfo, False)
    End Function

    ''' <summary>
    ''' Updates the existing row for PPSOrderPosID from oMember. With bWithRecalc, mbReSetQuantities
    ''' first derives the quantities again from BaseComponentQuantity and the order's base quantity,
    ''' so the checks below see the new values. No base unit conversion or external production
    ''' defaults are applied here.
    ''' </summary>
    Public Overloads Function bSave(oclientinfo As ClientInfo, bWithRecalc As Boolean) As Boolean

        Dim sSql As String
        Dim lOrderPosIndex As Integer
        Dim lPPSOrderID As Integer
        Dim lProductID As Integer
        ' This local hides the class property of the same name inside bSave.
        Dim lComponentPosTypeID As Integer
        Dim lPPSOrderPosID As Integer
        Dim rs As Recordset

        Try

            sSql = ""

            lPPSOrderID = oMember.lProp("PPSOrderID")
            lProductID = oMember.lProp("ReferenceKeyID")
            lComponentPosTypeID = oMember.lProp("ComponentPosTypeID")

            lPPSOrderPosID = oMember.lProp("PPSOrderPosID")


            If lPPSOrderID = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht gespeichert werden, da sie keinem Auftrag zugeordnet ist."))
                Return False
            End If

            ' A missing ID is replaced by a newly drawn one before the update below runs.
            If lPPSOrderPosID = 0 Then
                lPPSOrderPosID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderPositions")
                oMember.Prop("PPSOrderPosID") = lPPSOrderPosID
            End If

            If oMember.lProp("ComponentPosTypeID") = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da die Position keinen Positionstyp hat."))
                Return False
            End If

            If lPPSOrderID = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht eingefügt werden, da sie keinem Auftrag zugeordnet ist."))
                Return False
            End If

            'fehlenden Index berechnen
            If oMember.lProp("PosIndex") = 0 Then
                ' Same rule as in bInsert: the highest sibling PosIndex under the same order and
                ' parent, plus one.
                lOrderPosIndex = glGetDBValue(oclientinfo,
                                              "max(PosIndex)",
                                              "tdPPSOrderPositions",
                                              "PPSOrderID=" & lPPSOrderID & " and ParentPosID=" & oMember.lProp("ParentPosID"),
                                              0,
                                              PublicEnums.wfEnumDataSources.wfCacheDBAccess)
                lOrderPosIndex = lOrderPosIndex + 1
                oMember.Prop("PosIndex") = lOrderPosIndex
            End If

            ' Recalculation runs after the index step and before the quantity checks. On failure
            ' it returns False without adding another message here.
            If bWithRecalc AndAlso Not mbReSetQuantities(oclientinfo) Then Return False

            ' All three quantities must be non-zero for every position type, whereas bInsert
            ' checks quantities only for components and products.
            If oMember.cProp("PosQuantity") = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht gespeichert werden, da die Position keine Menge hat."))
                Return False
            End If

            If oMember.cProp("BaseQuantity") = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht gespeichert werden, da die Position keine Menge in BME hat."))
                Return False
            End If

            If oMember.cProp("BaseComponentQuantity") = 0 Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position kann nicht gespeichert werden, da die Position keine Einzelmenge in BME hat."))
                Return False
            End If

            ' The stored row of this position is passed to gbBuildUpdateExpression together with
            ' oMember to build the SET list in sSql.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "PPSOrderPosID=" & lPPSOrderPosID)

            DynamicObjectTools.gbBuildUpdateExpression(oclientinfo, oMember, rs, "", sSql)

            ' An empty expression means no update is issued, and the save still counts as
            ' successful.
            If sSql <> "" Then
                If DataMethods2.glDBUpdate(oclientinfo, "tdPPSOrderPositions", sSql, "PPSOrderPosID=" & lPPSOrderPosID) = 0 Then
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Die Position konnte nicht gespeichert werden."))
                    Return False
                End If
            End If

            Return True


        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Speichern der Position:") & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Loads by ID with all sub-positions, but without costs and times.
    ''' </summary>
    Public Overloads Function bLoad(oclientinfo As ClientInfo, lPPSOrderPosID As Integer, bWithStates As Boolean) As Boolean
        Dim rs As Recordset

        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "PPSOrderPosID=" & lPPSOrderPosID)

        Return bLoad(oclientinfo, rs, bWithStates)

    End Function
    ''' <summary>
    ''' Variant that can skip sub-positions. Costs and times are never loaded through it.
    ''' </summary>
    Public Overloads Function bLoad(oclientinfo As ClientInfo, lPPSOrderPosID As Integer, bWithStates As Boolean, bNoSubPos As Boolean) As Boolean
        Dim rs As Recordset

        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "PPSOrderPosID=" & lPPSOrderPosID)

        Return bLoad(oclientinfo, rs, bWithStates, False, bNoSubPos)

    End Function

    Public Overloads Function bLoad(oclientinfo As ClientInfo, rs As Recordset, bWithStates As Boolean) As Boolean
        Return bLoad(oclientinfo, rs, bWithStates, False)
    End Function

    Public Overloads Function bLoad(oclientinfo As ClientInfo, rs As Recordset, bWithStates As Boolean, bWithCostTimes As Boolean) As Boolean
        Return bLoad(oclientinfo, rs, bWithStates, bWithCostTimes, False)
    End Function

    ''' <summary>
    ''' Core loader: fills oMember from the current row of rs, then loads the sub-position tree,
    ''' states, and costs with times as requested, and stops at the first failure. Each child is
    ''' loaded through the four-argument overload, which always loads its own children, so bNoSubPos
    ''' stops the recursion only at this level. Children, times and costs are appended without
    ''' clearing the collections first.
    ''' </summary>
    Public Overloads Function bLoad(oclientinfo As ClientInfo, rs As Recordset, bWithStates As Boolean, bWithCostTimes As Boolean, bNoSubPos As Boolean) As Boolean
        Dim oPos As PPSOrderPos
        Dim rsSub As Recordset

        Try
            'Grunddaten laden
            If rs.EOF Then
                ' An empty recordset, such as an unknown ID passed to the ID overloads, is
                ' reported as an error.
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Es wurde keine Position übergeben."))
                Return False
            End If

            ' Only the current row of rs is read; the cursor is not moved here, which the child
            ' loop relies on when it advances rsSub itself.
            If Not DynamicObjectTools.gbInit(oMember, rs) Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen der Positionseigenschaften"))
                Return False
            End If

            If Not bNoSubPos Then

                'alle untergelagerten Positionen laden
                rsSub = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPositions", "ParentPosID=" & rs.Item("PPSOrderPosID").lValue _
                                                                                    & " and  PPSOrderID=" & rs.Item("PPSOrderID").lValue,
                                                                                    ,
                                                                                    "PosIndex")

                ' Children come in PosIndex order, so oPositions keeps the order that gbReNumber
                ' uses to build numbers.
                Do While Not rsSub.EOF
                    oPos = New PPSOrderPos
                    ' A failing child stops the whole load; children already added stay in
                    ' oPositions.
                    If Not oPos.bLoad(oclientinfo, rsSub, bWithStates, bWithCostTimes) Then
                        Return False
                    End If
                    oPositions.bAdd(oPos)
                    rsSub.MoveNext()
                Loop

            End If

            If bWithStates Then
                ' Only this position's states are loaded here; each child loads its own states in
                ' its recursive bLoad because bWithStates is passed down.
                If Not bLoadStates(oclientinfo) Then
                    Return False
                End If
            End If

            If bWithCostTimes Then
                ' Costs are loaded before times, and either failure returns False with the earlier
                ' data already in place.
                If Not bLoadCosts(oclientinfo) Then
                    Return False
                End If
                If Not bLoadTimes(oclientinfo) Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Position:") & ex.Message)
            Return False
        End Try
    End Function

    Public Overloads Function bLoadStates(oClientinfo As ClientInfo) As Boolean
        Return bLoadStates(oClientinfo, False)
    End Function

    ''' <summary>
    ''' Needs a PPSOrderPosID in oMember, so the position must be loaded or inserted first; an ID of
    ''' 0 is reported as not yet loaded.
    ''' </summary>
    Public Overloads Function bLoadStates(oclientinfo As ClientInfo, bWithSubPositions As Boolean) As Boolean
        Dim lPosID As Integer
        Dim rs As Recordset

        lPosID = oMember.lProp("PPSOrderPosID")

        If lPosID = 0 Then
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Positionsstatus. (Objekt wurde noch nicht geladen)"))
            Return False
        End If

        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosStates", "PPSOrderPosID=" & lPosID)

        Return bLoadStates(oclientinfo, rs, bWithSubPositions)

    End Function

    Public Overloads Function bLoadStates(oclientinfo As ClientInfo, lPPSOrderPosID As Integer) As Boolean
        Dim rs As Recordset

        rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosStates", "PPSOrderPosID=" & lPPSOrderPosID)

        Return bLoadStates(oclientinfo, rs)

    End Function

    Public Overloads Function bLoadStates(oclientinfo As ClientInfo, rs As Recordset) As Boolean
        Return bLoadStates(oclientinfo, rs, False)
    End Function

    Public Overloads Function bLoadStates(oclientinfo As ClientInfo, rs As Recordset, bWithSubPositions As Boolean) As Boolean
        Dim oPos As PPSOrderPos
        Try

            ' No state row is not an error: oStates keeps its earlier contents, True is returned,
            ' and sub-positions are not visited in that case.
            If rs.EOF Then Return True 'Keine Positionsstati gefunden

            ' Only the current row of rs is read into oStates, so each position holds one state
            ' record.
            If Not DynamicObjectTools.gbInit(oStates, rs) Then
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Positionsstatus"))
                Return False
            End If

            If bWithSubPositions Then
                ' Sub-positions must already be in oPositions. Each reloads its own states from
                ' the database and recurses to its own children.
                For Each oPos In oPositions
                    oPos.bLoadStates(oclientinfo, bWithSubPositions)
                Next
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden des Positionsstatus:") & ex.Message)
            Return False
        End Try
    End Function

    Function bLoadTimes(oclientinfo As ClientInfo) As Boolean
        Dim rs As Recordset
        Dim oTime As PPSOrderPosTime

        Try

            ' The inner join keeps only time rows whose TimeTypeID exists in tdComponentTimeTypes,
            ' and it passes the type columns to each time object.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosTimes inner join tdComponentTimeTypes on tdComponentTimeTypes.ComponentTimeTypeID = tdPPSOrderPosTimes.TimeTypeID", "PPSOrderPosID=" & oMember.lProp("PPSOrderPosID"))

            Do While Not rs.EOF
                oTime = New PPSOrderPosTime
                ' A failing entry stops the loop; earlier entries remain in oTimes.
                If Not oTime.bLoad(oclientinfo, rs) Then Return False
                oTimes.bAdd(oTime)
                rs.MoveNext()
            Loop

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Zeiten:") & ex.Message)
            Return False
        End Try
    End Function

    Function bLoadCosts(oclientinfo As ClientInfo) As Boolean
        Dim rs As Recordset
        Dim oCost As PPSOrderPosCost

        Try

            ' The inner join keeps only cost rows whose CostTypeID exists in tdCostTypes, and it
            ' adds the cost type columns.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosCosts inner join tdCostTypes on tdCostTypes.CostTypeID = tdPPSOrderPosCosts.CostTypeID", "PPSOrderPosID=" & oMember.lProp("PPSOrderPosID"))

            Do While Not rs.EOF
                oCost = New PPSOrderPosCost
                ' A failing entry stops the loop; earlier entries remain in oCosts.
                If Not oCost.bLoad(oclientinfo, rs) Then Return False
                oCosts.bAdd(oCost)
                rs.MoveNext()
            Loop

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Kosten:") & ex.Message)
            Return False
        End Try
    End Function

#End Region 'Other

#Region "Neunummerierung"

    '******************************************************
    '   Funktion: gbReNumber
    '
    '   Parameters:
    '       [inout] lOrderPosIndex
    '       [in]    sBaseNumber
    '------------------------------------------------------
    Public Function gbReNumber(ByVal oclientinfo As ClientInfo,
                               ByRef lOrderPosIndex As Integer,
                               ByVal sBaseNumber As String,
                               ByVal bWithSave As Boolean) As Boolean

        ' Walks the children depth first. Each child gets the next value of the shared ByRef
        ' counter lOrderPosIndex, so grandchildren continue the same sequence. For example, a
        ' position numbered 1 with counter 0 and children of PosIndex 1 and 2, where the first
        ' child has a child of PosIndex 3, yields 1.1 (index 1), 1.1.3 (index 2) and 1.2 (index
        ' 3).
        Dim oPos As PPSOrderPos

        For Each oPos In oPositions
            lOrderPosIndex = lOrderPosIndex + 1
            oPos.oMember.Prop("OrderPosIndex") = lOrderPosIndex
            ' PosIndex is used as stored, so gaps in PosIndex show up as gaps in the numbers.
            oPos.oMember.Prop("PosNumber") = sBaseNumber & "." & oPos.oMember.lProp("PosIndex")
            ' The child's new number becomes the base for its own children.
            oPos.gbReNumber(oclientinfo, lOrderPosIndex, oPos.oMember.sProp("PosNumber"), bWithSave)
        Next

        ' Writes this position's OrderPosIndex and PosNumber, which its parent set before
        ' recursing. Children are written inside their own calls, so each row is written after its
        ' descendants. The starting position is written with its values unchanged. True is always
        ' returned.
        If bWithSave Then
            DataMethods2.glDBUpdate(oclientinfo,
                                    "tdPPSOrderPositions",
                                    "OrderPosIndex=" & oMember.lProp("OrderPosIndex") & ",PosNumber=" & DataTools.gsStr2Sql(oMember.sProp("PosNumber")),
                                    "PPSOrderPosID=" & oMember.lProp("PPSOrderPosID"))

        End If

        Return True

    End Function

#End Region 'Neunummerierung

#Region "Zusatzinfos"
    Public Function gsGetVariantInfo(oClientInfo As ClientInfo,
                                     cQuantity As Decimal) As String

        Dim oVariantInfo As New BusinessTasks.Stock.StockVariants.VariantInfo
        Dim oVariantInfoPos As BusinessTasks.Stock.StockVariants.VariantInfoPos

        ' A quantity of 0 means the position's base quantity is used instead.
        If cQuantity = 0 Then
            cQuantity = oMember.cProp("BaseQuantity")
        End If
        ' Builds a single-entry variant list from ReferenceKeyVariantID and its VariantDesc in
        ' tdProductVariants, then returns it serialized by sXML(True).
        oVariantInfoPos = New BusinessTasks.Stock.StockVariants.VariantInfoPos
        oVariantInfoPos.cQuantity = cQuantity
        oVariantInfoPos.lVariantID = oMember.lProp("ReferenceKeyVariantID")
        oVariantInfoPos.sVariantDesc = gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & oVariantInfoPos.lVariantID)

        oVariantInfo.VariantPositions.Add(oVariantInfoPos)

        Return oVariantInfo.sXML(True)

    End Function

#End Region

    ''' <summary>
    ''' Sets BaseQuantity to BaseComponentQuantity times the order's BaseQuantity and derives
    ''' PosQuantity from it. For example, 2 per piece on an order of 50 gives BaseQuantity 100. Only
    ''' oMember is changed; bSave writes it afterwards.
    ''' </summary>
    Private Function mbReSetQuantities(oClientinfo As ClientInfo) As Boolean
        Dim oPPSOrder As PPSOrder
        Dim cMainBaseComponentQuantity As Decimal
        Dim cBaseQuantity As Decimal
        Dim cQuantity As Decimal
        Dim lPosTypeID As Integer
        Dim lParentPosID As Integer

        oPPSOrder = New PPSOrder
        ' The order is loaded again on every call to get its current base quantity; if that fails,
        ' False is returned.
        If Not oPPSOrder.bLoad(oClientinfo, oMember.lProp("PPSOrderID"), True) Then Return False
        lParentPosID = oMember.lProp("ParentPosID")
        cMainBaseComponentQuantity = oPPSOrder.oMember.cProp("BaseQuantity")
        lPosTypeID = oMember.lProp("ComponentPosTypeID")
        Select Case lPosTypeID
            Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent,
                 PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct
                'Menge anhand der Positionsmengeneinheit berechnen
                cBaseQuantity = oMember.cProp("BaseComponentQuantity")
                oMember.Prop("BaseQuantity") = cBaseQuantity * cMainBaseComponentQuantity
                ' For components and products the base quantity is converted back into PosUnit
                ' using the stored BaseUnit and UnitConversion, so PosQuantity stays in the
                ' position's own unit.
                BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientinfo,
                                                                                  oMember.cProp("BaseQuantity"),
                                                                                  oMember.sProp("PosUnit"),
                                                                                  oMember.lProp("ReferenceKeyID"),
                                                                                  cQuantity,
                                                                                  oMember.sProp("BaseUnit"),
                                                                                  oMember.cProp("UnitConversion"))
                oMember.Prop("PosQuantity") = cQuantity

            Case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess,
                 PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeDocument
                'Menge entspricht der Basismenge
                cBaseQuantity = oMember.cProp("BaseComponentQuantity")
                oMember.Prop("BaseQuantity") = cBaseQuantity * cMainBaseComponentQuantity
                ' Work processes and documents take the base quantity unchanged as the position
                ' quantity.
                oMember.Prop("PosQuantity") = oMember.cProp("BaseQuantity")
            Case Else
                ' Any other type is reported with its numeric ID, and gbRollbackTrans is called on
                ' the client's data connection before False is returned.
                oClientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientinfo, "Fehler beim Einfügen einer neuen Position - unzulässiger Positionstyp:") & lPosTypeID)
                oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                Return False
        End Select

        Return True

    End Function
End Class
