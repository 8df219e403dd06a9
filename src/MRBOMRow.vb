' Defines the MRBOMROW table as a COM-visible ISAFObject. Most interface members forward to an
' engine object, mData, which comes from the connection. Setting SAFConnect must be the first
' call: it stores the connection, gets mData once, makes this object its parent and runs
' InitFields to declare the columns, link fields and base query. After that, navigation, editing,
' Find, Requery and the Order, Filter, Query and Tag properties pass straight to mData, while
' Execute, the Field setter, IsValid and some attributes add their own handling. Option Strict Off
' lets Object results go into typed variables without explicit casts.
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions


''' <summary>
''' ClassInterfaceType.None means no class interface is generated, so COM clients reach this class
''' only through ISAFObject, its default interface. Every member is Private and implements an
''' ISAFObject member, so .NET code also needs an ISAFObject reference to call anything here.
''' </summary>
<System.Runtime.InteropServices.ProgId("MRBOMRow_NET.MRBOMRow"),System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> <System.Runtime.InteropServices.ComVisible(true)> Public Class MRBOMRow
    Implements ISAFObject

    '----------------------------------------------------------------------------------
    '	Esecuzione di SELECT
    '	Execute
    '----------------------------------------------------------------------------------
    Private Function Execute(ByVal name As String, _
                                           Optional ByRef params As ISAFParams = Nothing, _
                                           Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute

        '=========================================================================
        '
        '	Codice di Execute
        '	Execute code
        '
        '=========================================================================

        If params Is Nothing Then
            ' params is ByRef, so when the caller passed nothing, the new params object made by
            ' the connection's parent is also handed back to the caller's variable. This needs
            ' mSAFConnect; before SAFConnect is assigned, it is Nothing and this line throws.
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0 means no ID, so the new params stay empty. A params object supplied by
            ' the caller is never touched, and pID is then ignored: Execute("X", p, 5) with p not
            ' Nothing does not set any ID.
            If pID <> 0 Then
                ' ParamsValue stores the ID under the keys "ID" and "1". For example, pID = 42
                ' puts 42 there before the command runs.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' There is only a Case Else branch, so every command name, known or not, goes to
        ' mData.Execute with the params above. A name that needs local handling would get its own
        ' Case placed before Case Else.
        Select Case name
            Case Else
                Execute = mData.Execute(name, params)
        End Select

    End Function

    '----------------------------------------------------------------------------------
    '   Inizializza oggetto
    '   Object Initialization
    '----------------------------------------------------------------------------------
    Private Sub InitFields()

        '=========================================================================
        '
        '   Codice di InitFields
        '   InitFields code
        '
        '=========================================================================

        Dim lField As ISAFField
        ' The order of the Add calls sets the order of the 18 entries in mData.Fields: the key ID,
        ' the service field SYS_FLAGS, four data columns, six foreign-key columns, then six link
        ' fields.
        With mData.Fields
            ' Clearing first drops any fields already on mData, so the list below is the complete
            ' definition. InitFields runs only from the SAFConnect setter, right after mData is
            ' created.
            .Clear()

            '   Campo di ID (Key)
            lField = .newField
            ' Each field follows the same steps: take a blank field from newField, set its name,
            ' type and attributes inside With, then Add it. lField is reused for the next field,
            ' so each one must be added before newField is called again.
            With lField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                ' ID is both the key and the cluster key and carries the primary index. The
                ' Clustered and Primary entries returned for SAF_INDEXES name the same field, so
                ' change both together.
                .Attributes(ISAFFieldAttributeEnum.SAFKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(lField)

            '	Campi di servizio
            '	Service fields
            '
            lField = .newField
            With lField
                ' SYS_FLAGS is a cluster-key column with no key, updatable or index setting.
                ' Nothing in this class reads or writes it.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
            End With

            '	Resto dei campi
            '	Others fields
            '
            .Add(lField)
            ' The four data columns that follow are the only fields marked SAFUpdatableField. ID,
            ' SYS_FLAGS and the six foreign-key columns carry no such attribute.
            lField = .newField
            With lField
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFUpdatableField) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "NORMATIVE"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFUpdatableField) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "FIXQUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFUpdatableField) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFText
                ' DESCRIPTION is the only mandatory field and the only one given a Size, 127.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFMandatoryField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFUpdatableField) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDMRBOM"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKeyField) = True
                ' IDMRBOM is the only foreign-key column with a foreign index. IDGRARTICLE,
                ' IDMROPERATION and IDGRARTICLECAT get secondary indexes, and IDDRSTORE and
                ' IDGRUNIT get none. The four indexed fields match the I_MRBOMRow_ entries in the
                ' SAF_INDEXES attribute, so an index added or dropped here must be changed there
                ' too.
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFLong
                ' Every foreign-key column is also a cluster-key field. Together with ID and
                ' SYS_FLAGS, that gives eight fields with SAFClusterKeyField.
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKeyField) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKeyField) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDMROPERATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKeyField) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKeyField) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRARTICLECAT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFClusterKeyField) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKeyField) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' The link field's name, MRBOM, is the part before the dot that the Field setter
                ' resolves, as in "MRBOM.CODE". LinkObject names the object type to look up.
                ' LinkProperty pairs the name ID with this row's IDMRBOM column, and LinkQuery
                ' "ID=<?>" filters on that ID.
                .Name = "MRBOM"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRBOM"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRBOM"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Same lookup pattern as MRBOM, keyed by IDDRSTORE. Renaming the foreign-key
                ' column above means changing this LinkProperty Value too.
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Lookup link to GRARTICLE through IDGRARTICLE. Field("GRARTICLE.<name>") writes
                ' are routed through it.
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Lookup link to MROPERATION through IDMROPERATION, built the same way as the
                ' others.
                .Name = "MROPERATION"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MROPERATION"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMROPERATION"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Lookup link to GRUNIT through IDGRUNIT. "GRUNIT.CODE" in the Field setter
                ' resolves this field and then sets CODE on the linked object.
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Last link field, to GRARTICLECAT through IDGRARTICLECAT. It is the final entry
                ' in mData.Fields.
                .Name = "GRARTICLECAT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLECAT"
                End With
            End With
            .Add(lField)
        End With
        ' The query is set after the fields, so mData already has the full column list. This is
        ' the base SELECT over MRBOMROW; the Query property can replace it later, and Filter and
        ' Order are set separately on mData.
        mData.Query = "SELECT * FROM MRBOMROW"
    End Sub

    '------------------------------------------------------------------------
    '   Ritorna il tipo SAF dell'oggetto
    '   Gets SAF's type of object
    '------------------------------------------------------------------------
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' A constant type name that reads no mData state. It is one of the few members that
            ' work before SAFConnect is set.
            SAFType = "MRBOMRow"
        End Get
    End Property

    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' Init only forwards to mData, so SAFConnect must be assigned first. Otherwise mData is
        ' Nothing and the call throws.
        Init = mData.Init
    End Function


    '------------------------------------------------------------------------
    '   Inserimento record
    '   AddNew
    '------------------------------------------------------------------------
    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        '=========================================================================
        '
        '   Codice di AddNew
        '   AddNew code
        '
        '=========================================================================
        ' The engine's result is returned as is, with no checks of its own. Update and the other
        ' record operations work the same way.
        AddNew = mData.AddNew
    End Function

    '----------------------------------------------------------------------------------
    '   Aggiornamento record
    '   Updates a record
    '----------------------------------------------------------------------------------
    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        '=========================================================================
        '
        '   Codice di Update
        '   Update code
        '
        '=========================================================================
        Update = mData.Update
    End Function

    '----------------------------------------------------------------------------------
    '   Cancellazione aggiornamento record
    '   Cancels a record updating
    '----------------------------------------------------------------------------------
    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        '=========================================================================
        '
        '   Codice di CancelUpdate
        '   CancelUpdate code
        '
        '=========================================================================

        CancelUpdate = mData.CancelUpdate
    End Function

    '----------------------------------------------------------------------------------
    '	Cancellazione record
    '	Delete
    '----------------------------------------------------------------------------------
    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        '=========================================================================
        '
        '   Codice di Delete
        '   Delete code
        '
        '=========================================================================

        Delete = mData.Delete
    End Function

    '----------------------------------------------------------------------------------
    '   Move
    '----------------------------------------------------------------------------------
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        '=========================================================================
        '
        '   Codice di Move
        '   Move code
        '
        '=========================================================================

        Move = mData.Move(off, start)
    End Function

    '----------------------------------------------------------------------------------
    '   Primo record
    '   First record
    '----------------------------------------------------------------------------------
    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        '=========================================================================
        '
        '   Codice di FirstRec
        '   FirstRec code
        '
        '=========================================================================

        FirstRec = mData.FirstRec
    End Function

    '----------------------------------------------------------------------------------
    '   Ultimo record
    '   Last Record
    '----------------------------------------------------------------------------------
    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        '=========================================================================
        '
        '   Codice di LastRec
        '   LastRec code
        '
        '=========================================================================

        LastRec = mData.LastRec
    End Function

    '----------------------------------------------------------------------------------
    '   Record precedente
    '   Previous record
    '----------------------------------------------------------------------------------
    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        '=========================================================================
        '
        '   Codice di PrevRec
        '   PrevRec code
        '
        '=========================================================================

        PrevRec = mData.PrevRec
    End Function

    '----------------------------------------------------------------------------------
    '   Record successivo
    '   Next record
    '----------------------------------------------------------------------------------
    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        '=========================================================================
        '
        '   Codice di NextRec
        '   NextRec code
        '
        '=========================================================================

        NextRec = mData.NextRec
    End Function

    '----------------------------------------------------------------------------------
    '   Conteggio record
    '   Record count
    '----------------------------------------------------------------------------------
    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            '=========================================================================
            '
            '   Codice di Count
            '   Count code
            '
            '=========================================================================

            Count = mData.Count
        End Get
    End Property

    '----------------------------------------------------------------------------------
    '	Requery
    '----------------------------------------------------------------------------------
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, _
                                           Optional ByVal deep As Boolean = False, _
                                           Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        '=========================================================================
        '
        '   Codice di Requery
        '   Requery code
        '
        '=========================================================================

        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    '----------------------------------------------------------------------------------
    '   Ricerca record (stringa)
    '   Search record (string)
    '----------------------------------------------------------------------------------
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        '=========================================================================
        '
        '   Codice di Find
        '   Find code
        '
        '=========================================================================
        '   La stringa vFind contiene la stringa di ricerca formattata come segue:
        '   The string vFind contains a search string like this:
        '
        '       <NomeCampo>:<TipoConfronto>:<ValoreConfronto>[;...]
        '
        '=========================================================================
        Find = mData.Find(vFind, direction)
    End Function

    '----------------------------------------------------------------------------------
    '   Cambio Struttura
    '   Change Structure
    '----------------------------------------------------------------------------------
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        '=========================================================================
        '
        '   Codice di ChangeStructure
        '   ChangeStructure code
        '
        '=========================================================================

        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    '----------------------------------------------------------------------------------
    '   Proprietà LinkProperty
    '   LinkProperty property
    '----------------------------------------------------------------------------------
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ' Returns mData's LinkProperty. That is separate from the LinkProperty values set on
            ' each link field in InitFields.
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    '----------------------------------------------------------------------------------
    '   GetRows
    '----------------------------------------------------------------------------------
    Private Function GetRows(Optional ByVal rows As Integer = -1, _
                                    Optional ByVal start As Object = Nothing, _
                                    Optional ByVal Fields As Object = Nothing, _
                                    Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows

        '=========================================================================
        '
        '	Codice di GetRows
        '	GetRows code
        '
        '===================================================================================

        GetRows = mData.GetRows(rows, start, Fields, includeBookmarks)

    End Function

    '----------------------------------------------------------------------------------
    '   Proprietà Fields
    '   Fields property
    '----------------------------------------------------------------------------------
    Private ReadOnly Property Fields() As ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ' Returns mData.Fields, the collection that InitFields cleared and then filled with
            ' the columns and link fields.
            Fields = mData.Fields
        End Get
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà Field (Stringa)
    '   Field property (String)
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            '=========================================================================
            '
            '	Codice di Field (Stringa)
            '	Field (String) code
            '
            '=========================================================================

            ISAFObject_Field = mData.Field(pIndex)
        End Get

        Set(ByVal Value As Object)
            ' Object values other than strings are assigned whole under pIndex, even when the name
            ' contains a dot. Only strings and value types take the dotted path below. For
            ' example, assigning an object to "GRUNIT.X" sets mData.Field("GRUNIT.X") directly.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' SAF_FORCE_LINK is set on mData before the link field is read, and it stays True
                ' afterwards because nothing here resets it.
                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                Dim pos As Integer
                ' The name is split at the first dot only. For example, "GRUNIT.CODE" gives pos =
                ' 7, so the link field is "GRUNIT" and "CODE" is set on the linked object. With
                ' "MRBOM.A.B" the linked object receives "A.B" and resolves any further dots
                ' itself.
                pos = InStr(1, pIndex, ".")
                ' The value mData returns for the part before the dot must implement ISAFObject,
                ' or CType throws InvalidCastException. That happens, for example, with
                ' "QUANTITY.X", where QUANTITY is a plain column. A leading dot gives pos = 1 and
                ' an empty field name.
                With CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                    ' Mid from pos + 1 takes everything after the first dot. A trailing dot, as in
                    ' "GRUNIT.", passes an empty name to the linked object.
                    .Field(Mid(pIndex, pos + 1)) = Value
                End With
            Else
                ' A name without a dot is set directly on mData, with no name check here.
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà Order
    '   Order property
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            '=========================================================================
            '
            '	Codice di Order (Get)
            '	Order (Get) code
            '
            '=========================================================================

            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            '=========================================================================
            '
            '	Codice di Order (Set)
            '	Order (Set) code
            '
            '=========================================================================

            mData.Order = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà Filter
    '   Filter property
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            '=========================================================================
            '
            '	Codice di Filter (Get)
            '	Filter (Get) code
            '
            '=========================================================================

            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            '=========================================================================
            '
            '	Codice di Filter (Set)
            '	Filter (Set) code
            '
            '=========================================================================

            mData.Filter = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà Query (Get)
    '   Query property (Get)
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            '=========================================================================
            '
            '	Codice di Query (Get)
            '	Query (Get) code
            '
            '=========================================================================

            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            '=========================================================================
            '
            '	Codice di Query (Set)
            '	Query (Set) code
            '
            '=========================================================================

            mData.Query = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà BOF (inizio file)
    '   BOF property (Beginning of File)
    '----------------------------------------------------------------------------------
    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            '=========================================================================
            '
            '	Codice di BOF
            '	BOF code
            '
            '=========================================================================

            BOF = mData.BOF

        End Get
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà EOF (fine file)
    '   EOF property (End of Record)
    '----------------------------------------------------------------------------------
    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            '=========================================================================
            '
            '	Codice di EOF
            '	EOF code
            '
            '=========================================================================

            EOF = mData.EOF

        End Get
    End Property

    '----------------------------------------------------------------------------------
    '	Proprietà IsValid
    '	IsValid property
    '----------------------------------------------------------------------------------
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            '=========================================================================
            '
            '	Codice di IsValid
            '	IsValid code
            '
            '=========================================================================

            Dim retval As Boolean
            ' mData decides validity; this property adds only the handling for the failure case.
            retval = mData.IsValid
            ' When mData reports valid, the result is True whether or not mData is at EOF, since
            ' both branches below give True.
            If retval Then
                If mData.EOF Then
                    IsValid = True
                Else
                    IsValid = retval
                End If
            Else
                ' On failure, the engine's error text is copied into mErrorDescription, so reading
                ' the SAFErrorDescription attribute from this object afterwards returns it. Option
                ' Strict Off converts the Object attribute to String implicitly. A later
                ' successful IsValid does not clear the text.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                IsValid = False
            End If

        End Get
    End Property

    '----------------------------------------------------------------------------------
    '	Proprietà Bookmark
    '	Bookmark property
    '----------------------------------------------------------------------------------
    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            '=========================================================================
            '
            '	Codice di Bookmark (Get)
            '	Bookmark (Get) code
            '
            '=========================================================================

            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            '=========================================================================
            '
            '	Codice di Bookmark (Set)
            '	Bookmark (Set) code
            '
            '=========================================================================

            mData.Bookmark = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà Attributes
    '   Attributes property
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            '=========================================================================
            '
            '	Codice di Attributes (lettura)
            '	Attributes (Get) code
            '
            '=========================================================================

            Select Case index
                ' SAF_INDEXES is built fresh on each read from the connection's parent. It
                ' therefore needs SAFConnect set, and each read returns a new params object.
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ' Clustered and Primary both map to ID, matching the key and primary-index
                    ' settings on ID in InitFields.
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' Each named index lists its single column under Field_1. These four names
                    ' correspond to the fields given SAFNormalIndex in InitFields.
                    ParamsValue(params, "I_MRBOMRow_IDMRBOM", "Field_1") = "IDMRBOM"
                    ParamsValue(params, "I_MRBOMRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(params, "I_MRBOMRow_IDMROPERATION", "Field_1") = "IDMROPERATION"
                    ParamsValue(params, "I_MRBOMRow_IDGRARTICLECAT", "Field_1") = "IDGRARTICLECAT"
                    ISAFObject_Attributes = params
                ' The array is dimensioned (0, 2): one row holding three values, an object name, a
                ' column name and a Boolean flag. A second relation would need the first bound
                ' raised, for example to (1, 2).
                Case ISAFObjectAttributeEnum.SAFRelations
                    Dim relations(0, 2) As Object
                    relations(0, 0) = "MOFillOrder"
                    relations(0, 1) = "IDMRBOMROW"
                    relations(0, 2) = True
                    ISAFObject_Attributes = relations
                ' Returns the text IsValid stored, not mData's current value. It stays "" until an
                ' IsValid read fails.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                ' These two attributes return False from this object without asking mData. Setting
                ' them through the Attributes setter changes mData but not what is read back here,
                ' and the same holds for the three cases above.
                Case ISAFObjectAttributeEnum.SAFObjAttFields
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFObjAttTransactions
                    ISAFObject_Attributes = False
                ' Any other attribute, including SAF_FORCE_LINK set by the Field setter, is read
                ' from mData.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            '=========================================================================
            '
            '	Codice di Attributes (impostazione)
            '	Attributes (Set) code
            '
            '=========================================================================

            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                ' Both branches store the value on mData unchanged, whether it is an object
                ' reference or a plain value.
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If

        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà Tag
    '   Tag property
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            '=========================================================================
            '
            '	Codice di Tag (lettura)
            '	Tag (Get) code
            '
            '=========================================================================

            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            '=========================================================================
            '
            '	Codice di Tag (impostazione)
            '	Tag (Set) code
            '
            '=========================================================================

            mData.Tag = Value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    '   Proprietà SAFConnect
    '   SAFConnect property
    '----------------------------------------------------------------------------------
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' Returns the connection last assigned, which may differ from the one mData was
            ' created with.
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' GetISAFObjectImpl below is called on mSAFConnect, so the connection must be stored
            ' first. Assigning Nothing before mData exists makes that call throw.
            mSAFConnect = Value
            'Inizializza i dati
            'Gets data reference
            If mData Is Nothing Then
                ' mData is created only on the first assignment. Later assignments replace
                ' mSAFConnect but leave mData, its fields and its own connection as they were.
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData gets this object as its Parent and the same connection. InitFields runs
                ' last because it writes mData.Fields and mData.Query.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Execute and the SAF_INDEXES attribute also use this connection's parent to create params
    ''' objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The engine object that does almost all the work. It is Nothing until SAFConnect is first
    ''' set, and is never replaced after that.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Starts as an empty string, so SAFErrorDescription reads "" until an IsValid read fails.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Parent is kept only in mParent and never passed to mData, whose own Parent is this object.
    ''' Reading it before any assignment returns Nothing.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
    ''' <summary>
    ''' Backing field for Parent; Dim at class level makes it Private.
    ''' </summary>
    Dim mParent As ISAFObject
End Class
