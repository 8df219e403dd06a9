' A COM-visible data object for rows of the MRRESOURCEROW table that wraps a generic ISAFObject
' and passes almost every interface member on to it. Assigning SAFConnect creates that inner
' object, points its Parent back at this wrapper and defines the row's fields and base query. That
' assignment must come before any other call, because the other members use mData without checking
' it. The class's own logic is in three places: the Field setter, which routes dotted names to a
' linked object; IsValid, which caches the inner error text; and Attributes, which answers index,
' error and some state queries itself.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the object
''' only through ISAFObject, its default interface, and can create it late-bound by the ProgId. The
''' members below are Private and can only be called through that interface.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("MRResourceRow_NET.MRResourceRow")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class MRResourceRow
    Implements ISAFObject

    ' ISAFObject Implementation
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the fields and records; it is Nothing until the SAFConnect
    ''' setter creates it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent set by the caller; it is kept apart from mData.Parent, which the SAFConnect setter
    ''' points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Text from the inner object's last failed IsValid check, returned by
    ''' Attributes(SAFErrorDescription); it keeps that value after later successful checks.
    ''' </summary>
    Private mErrorDescription As String = ""

    ' Execute methods
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, _
    Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so when the caller passes Nothing, a new parameter set built from the
        ' connection's parent replaces it and the caller sees that set afterwards. pID is used
        ' only here, as the ID value, and only when no params were given; it is not forwarded.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Every name falls to Case Else and goes unchanged to the inner object with 0 as its third
        ' argument; a row-specific action would be a Case placed before it.
        Select Case name
            Case Else
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list and base query; it runs from the SAFConnect setter
    ''' right after mData is created. Clear comes first so a repeated call does not add the same
    ''' fields twice.
    ''' </summary>
    Private Sub InitFields()
        Dim lNewField As ISAFField
        With mData.Fields
            .Clear()
            'Primary fields

            ' Field: ID
            lNewField = .newField
            With lNewField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                ' ID is filled by auto-increment, hidden, and marked as the primary index, which
                ' the SAF_INDEXES attribute also names.
                .Attributes(ISAFFieldAttributeEnum.SAFAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            ' The extra parentheses pass lNewField as an expression rather than the variable, so a
            ' ByRef parameter of Add could not reassign the local.
            .Add((lNewField))

            lNewField = .newField
            With lNewField
                ' SYS_FLAGS is hidden like ID but is not marked nullable.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
            End With
            .Add((lNewField))

            ' weekdays
            ' Field: WD7
            lNewField = .newField
            With lNewField
                ' The seven WD fields are nullable booleans, added in descending order from WD7 to
                ' WD1.
                .Name = "WD7"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: WD6
            lNewField = .newField
            With lNewField
                .Name = "WD6"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: WD5
            lNewField = .newField
            With lNewField
                .Name = "WD5"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: WD4
            lNewField = .newField
            With lNewField
                .Name = "WD4"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: WD3
            lNewField = .newField
            With lNewField
                .Name = "WD3"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: WD2
            lNewField = .newField
            With lNewField
                .Name = "WD2"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: WD1
            lNewField = .newField
            With lNewField
                .Name = "WD1"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: TYPE
            lNewField = .newField
            With lNewField
                .Name = "TYPE"
                .FType = SAFDataType.SAFText
                .Size = 127
                ' TYPE and SCHEDULE are each marked both required and nullable with a size of 127,
                ' while DESCRIPTION below has size 255 and is not required.
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: SCHEDULE
            lNewField = .newField
            With lNewField
                .Name = "SCHEDULE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: HOURCOUNT
            lNewField = .newField
            With lNewField
                .Name = "HOURCOUNT"
                ' HOURCOUNT, FREQUENCY, CMONTH and CDAY are all nullable short integers.
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: FREQUENCY
            lNewField = .newField
            With lNewField
                .Name = "FREQUENCY"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: ENDDATE
            lNewField = .newField
            With lNewField
                .Name = "ENDDATE"
                ' ENDDATE is added before BEGINDATE; both are nullable dates.
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: DESCRIPTION
            lNewField = .newField
            With lNewField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFText
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: CMONTH
            lNewField = .newField
            With lNewField
                .Name = "CMONTH"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: CDAY
            lNewField = .newField
            With lNewField
                .Name = "CDAY"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))

            ' Field: BEGINDATE
            lNewField = .newField
            With lNewField
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
            End With
            .Add((lNewField))


            ' Field: IDMRRESOURCE
            lNewField = .newField
            With lNewField
                .Name = "IDMRRESOURCE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFHidden) = True
                ' IDMRRESOURCE holds the key that the MRRESOURCE link below uses to find its
                ' resource; a resource has many rows, so the key is not unique.
                .Attributes(ISAFFieldAttributeEnum.SAFUnique) = False
            End With
            .Add((lNewField))


            ' Field: MRRESOURCE
            lNewField = .newField
            With lNewField
                .Name = "MRRESOURCE"
                ' MRRESOURCE is a lookup link to an MRRESOURCE object; its link property pairs the
                ' linked object's ID with this row's IDMRRESOURCE column for the ID=<?> query.
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRRESOURCE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRRESOURCE"
                End With
            End With
            .Add((lNewField))


        End With 'With mData.Fields

        ' configure mData
        mData.Query = "SELECT * FROM MRRESOURCEROW"
    End Sub


    ' Implementacion de los metodos de ISAFObject.

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The type name returned is fixed and is spelled differently in case from the table
            ' name MRRESOURCEROW.
            ISAFObject_SAFType = "MRResourceRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Init and the record methods below pass straight through to the inner object and return
        ' its success flag unchanged.
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function


    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function


    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function


    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' off and start are forwarded as given, including a Nothing start.
        ISAFObject_Move = mData.Move(off, start)
    End Function


    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function


    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function


    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function


    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' Omitted flags take the defaults declared here and are then forwarded as given.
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


    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default of -1 rows and the Nothing start and fields are passed through, so the inner
        ' object decides what they mean.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property


    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' The getter reads any name straight from the inner object, dotted or not; only the
            ' setter splits on the dot.
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings go through the reference setter. Strings and value types
            ' go through the Field setter, so string values are never treated as objects.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' For a name such as "MRRESOURCE.NAME" the dot is at position 11, so Left takes
                ' "MRRESOURCE", Mid from 12 takes "NAME", and the value is set on the linked
                ' object, not on this row. Only the first dot splits, so any later dots stay in
                ' the inner name.
                If InStr(1, pIndex, ".") > 0 Then
                    ' The force-link attribute is switched on before the linked object is fetched
                    ' and is not reset afterwards.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    objLink.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            ' Order, Filter and Query are all kept on the inner object, so setting Query replaces
            ' the SELECT that InitFields set.
            mData.Order = Value
        End Set
    End Property


    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
            ' The result equals the inner IsValid value. On failure, the inner error text is first
            ' copied into mErrorDescription, which is where Attributes(SAFErrorDescription) reads
            ' it; when valid, the EOF check also ends in True.
            Dim lValid As Boolean = mData.IsValid
            If Not lValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)

                Return False
            Else
                If mData.EOF Then
                    Return True
                End If
            End If
            Return lValid
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Four attributes are answered here and never reach the inner object; every other
            ' index is read from it.
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' A fresh parameter set is built on each read, naming IDMRResource as
                    ' clustered and ID as primary, matching the fields defined in InitFields.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "IDMRResource"
                    ParamsValue(params, "Primary") = "ID"
                    Return params
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' SAFUpdating and SAFExists always read False here, whatever state the inner
                ' object holds.
                Case ISAFObjectAttributeEnum.SAFUpdating
                    Return False
                Case ISAFObjectAttributeEnum.SAFExists
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as Field: objects by reference, strings and values through
            ' the Attributes setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                ' Every value is written to the inner object, including the four indexes the
                ' getter answers itself, so writing SAFErrorDescription does not change what the
                ' getter returns.
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If

        End Set
    End Property


    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on the inner object, not in this wrapper.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The inner object is created only on the first assignment; later assignments replace
            ' mSAFConnect but leave mData with the connection it was first given.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is set to this wrapper and the connection is passed on before InitFields
                ' runs and fills the inner field list.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property


    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Setting Parent does not change mData.Parent, which still points at this wrapper.
            mParent = value
        End Set
    End Property


End Class
