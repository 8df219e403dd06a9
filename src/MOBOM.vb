' Presents one COM object for the MOBOM table by wrapping an inner ISAFObject (mData) that the
' connection supplies. Almost every ISAFObject member forwards to mData unchanged. The SAFConnect
' setter must run first: it creates mData, points it back at this wrapper and calls InitFields to
' define the fields and default query. Until then mData and mSAFConnect are Nothing, so any other
' member fails. Only Execute, Field's setter, IsValid and Attributes add their own logic, through
' default params, dotted link writes, a kept error text and fixed attribute answers.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' With ClassInterfaceType.None, COM clients reach this object only through ISAFObject, which is
''' why every member is a private interface implementation rather than a public method.
''' </summary>
<ComVisible(True), ProgId("MOBOM_NET.MOBOM"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> Public Class MOBOM
    Implements ISAFObject
    ''' <summary>
    ''' Assigned only by the SAFConnect setter; Execute and the SAF_INDEXES attribute both build new
    ''' params objects through its parent.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Holds the inner object that stores records and fields; it stays Nothing until SAFConnect is
    ''' first set, and is never replaced after that.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property; it is not the inner object's parent, which is set to this
    ''' wrapper instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only when IsValid finds mData invalid, so a later valid check leaves the previous
    ''' text in place for Attributes(SAFErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' When the caller passes no params, a fresh params object is built and, because params is
    ''' ByRef, handed back to the caller; a supplied params object is sent as is and pID is then
    ''' ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.parent.newISAFParams
            ' The Integer converts to Boolean, so 0 adds no ID entry and any other value, negative
            ' included, does: Execute("X", , 42) sends params whose ID/1 path holds 42.
            If pID Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ISAFObject_Execute = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Rebuilds the field list in two groups, first the stored columns and then link fields that
    ''' reach related objects through those columns, and finishes by setting the default query; each
    ''' field is configured fully on vField before it is added.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        With mData.Fields
            ' Clearing first means a repeated call rebuilds the same list instead of appending
            ' duplicate fields.
            .Clear()
            '.newField :INIZIO II CAMPI DEL SECONDO LIVELLO ED ID DEL SOTTO-OGGETTO
            vField = .newField
            With vField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
                ' ID is the only primary key, and it is read-only and auto-incremented. The
                ' "Clustered" and "Primary" entries in SAF_INDEXES also name it.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                ' SYS_FLAGS carries AutoInc but no index and no WasChanged flag.
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "SPECIFIC"
                .FType = SAFDataType.SAFBoolean
                ' SPECIFIC, QUANTITY, FIXQUANTITY and DESCRIPTION are the four fields here that
                ' start with WasChanged set.
                .Attributes(ISAFFieldAttributeEnum.WasChanged) = True
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.WasChanged) = True
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "FIXQUANTITY"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.WasChanged) = True
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.WasChanged) = True
            End With
            .Add(vField)
            vField = .newField
            With vField
                ' IDMOOPERATION, IDGRUNIT, IDGRARTICLECAT, IDGRARTICLE and IDDRSTORE share one
                ' pattern: Long, AutoInc and AllowNull, and each feeds the link field of the
                ' matching name further down.
                .Name = "IDMOOPERATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
                .Attributes(ISAFFieldAttributeEnum.AllowNull) = True
                ' Each field given SAFNormalIndex needs an I_MOBOM_<field> entry in the
                ' SAF_INDEXES attribute; changing one without the other leaves the two lists out
                ' of step.
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
                .Attributes(ISAFFieldAttributeEnum.AllowNull) = True
            End With
            ' IDGRUNIT has no IndexType, which matches the missing index entry for it in
            ' Attributes.
            .Add(vField)
            vField = .newField
            With vField
                .Name = "IDGRARTICLECAT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
                .Attributes(ISAFFieldAttributeEnum.AllowNull) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
                .Attributes(ISAFFieldAttributeEnum.AllowNull) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(vField)
            vField = .newField
            With vField
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.AutoInc) = True
                .Attributes(ISAFFieldAttributeEnum.AllowNull) = True
            End With
            .Add(vField)
            '.newField :INIZIO CAMPI LOOKUP VERSO OGGETTI IN RELAZIONE O CHE HANNO DEI FIGLI
            vField = .newField
            With vField
                .Name = "MOOPERATION"
                ' The link field's name is the prefix the Field setter expects in dotted writes
                ' such as MOOPERATION.<name>.
                .FType = SAFDataType.SAFLink
                .LinkObject = "MOOPERATION"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMOOPERATION"
                End With
            End With
            .Add(vField)
            vField = .newField
            With vField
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
            .Add(vField)
            vField = .newField
            With vField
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
            .Add(vField)
            vField = .newField
            With vField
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
            .Add(vField)
            vField = .newField
            With vField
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
            .Add(vField)
        End With
        ' The default query is set only after the field list is complete; a later Query assignment
        ' replaces it.
        mData.Query = "SELECT * FROM MOBOM"
    End Sub
    ''' <summary>
    ''' Returns the same name used for the table in the default query and as the prefix of the index
    ''' names in SAF_INDEXES.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "MOBOM"
        End Get
    End Property
    ''' <summary>
    ''' From here through Count, each member forwards to mData, so its result and side effects are
    ''' mData's own.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
    ''' <summary>
    ''' The defaults (member query on, deep and local off) apply when the caller omits the arguments
    ''' and are passed on to mData explicitly.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' rows = -1 is the default sent to mData when the caller gives no row count.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reads pass the name straight through with no dot handling, unlike writes.
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are written directly under pIndex, even when
            ' the name contains a dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name writes into a linked object. For "GRUNIT.X", InStr returns 7, Left
                ' takes 6 characters ("GRUNIT") and Mid starts at 8 ("X"); everything after the
                ' first dot, further dots included, becomes the linked field name.
                If InStr(1, pIndex, ".") > 0 Then
                    ' SAF_FORCE_LINK is switched on before the linked write, and nothing here
                    ' switches it off again.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    ' The part before the dot must name a link field whose value is an ISAFObject;
                    ' a scalar field such as QUANTITY makes CType fail, and a Nothing value fails
                    ' on the .Field call.
                    With CType(mData.Field(Left(pIndex, InStr(1, pIndex, ".") - 1)), ISAFObject)
                        .Field(Mid(pIndex, InStr(1, pIndex, ".") + 1)) = value
                    End With
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            ' Order, Filter and Query below are plain pass-throughs, so their rules for valid
            ' strings are mData's.
            mData.Order = value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The validity result comes entirely from mData; on failure its error text is copied
            ' so Attributes can return it later.
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Exit Property
            End If
            If mData.EOF Then Exit Property
        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Four keys are answered here and never read from mData; any other key falls through
            ' to mData.
            Dim params As ISAFParams
            Select Case index
                ' A new params object is built on every read. Its three secondary index entries
                ' match the fields marked IndexTypeEnum.SAFNormalIndex in InitFields. IDGRUNIT and
                ' IDDRSTORE get no index entry.
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    params = mSAFConnect.Parent.newISAFParams()
                    ' Clustered and Primary use a one-level path, while each secondary index uses
                    ' two levels, its name and then Field_1, holding the column name.
                    SAFServFunctions.ParamsValue(params, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(params, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(params, New String() {"I_MOBOM_IDMOOPERATION", "Field_1"}) = "IDMOOPERATION"
                    SAFServFunctions.ParamsValue(params, New String() {"I_MOBOM_IDGRARTICLECAT", "Field_1"}) = "IDGRARTICLECAT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_MOBOM_IDGRARTICLE", "Field_1"}) = "IDGRARTICLE"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Reads come from the wrapper's own copy, while the setter below writes the
                    ' same key into mData instead.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.DeleteOnCascade
                    ' DeleteOnCascade and Transient always read as False here, whatever value was
                    ' set for them.
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.Transient
                    ISAFObject_Attributes = False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on mData, not on the wrapper.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Each assignment replaces mSAFConnect, which Execute and Attributes then use; mData
            ' still holds the connection given on the first assignment.
            mSAFConnect = value
            ' The inner object is created and its fields built only once, on the first assignment.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets this wrapper as parent and the connection before
                ' InitFields runs, since InitFields works through mData.Fields and mData.Query.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                'INIZIALIZZAZIONE CAMPI DELL'OGGETTO
                InitFields()
            End If
        End Set
    End Property
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Returns only what the setter stored; the value is never passed to mData.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
