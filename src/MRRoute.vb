' MRRoute is a COM-visible ISAFObject that wraps an inner ISAFObject, which it gets from the
' connection, and passes nearly every navigation, query and editing call through to it unchanged.
' When the connection is first assigned, it builds the inner object's record layout: its fields,
' its links to child objects and its base query. Around that delegation it adds its own rules.
' IsValid requires a Code. Update fills DXCode, stamps TS, clears one SYS_FLAGS bit and rejects
' duplicates before saving. Attributes reports the index and relation descriptions. SAFConnect
' must be set before any other member is used, because mData stays Nothing until then.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET

Imports Mellaria.SAF

Imports Mellaria.SAF.SAFTypeLibNET.ISAFField
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFields
Imports Mellaria.SAF.SAFTypeLibNET.ISAFProperty
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFAccessControl
Imports Mellaria.SAF.SAFParamsTypeLib

Imports Mellaria.SAF.ServFunctions.SAFServFunctions


''' <summary>
''' Registered under a fixed ProgId with ISAFObject as the default interface and no generated class
''' interface, so COM clients reach this class only through ISAFObject.
''' </summary>
<ProgId("MRRoute_NET.MRRoute"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True)> Public Class MRRoute
    Implements ISAFObject

    ''' <summary>
    ''' Connection assigned through the SAFConnect property; it supplies the inner object, new
    ''' parameter sets, translations and user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation that holds the records and receives the delegated calls; it is created
    ''' once, on the first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; the inner object's Parent is this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last message set by IsValid or Update; it is returned by Attributes(SAFErrorDescription) in
    ''' place of the inner object's value.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' The checks run in order and stop at the first failure: the inner object's own validity,
    ''' whose message is copied, then the empty-position case, then the Code check.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(SAFErrorDescription)
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' At EOF there is no current record to check, so the object counts as valid.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If

            ' OrElse keeps the string comparison from running on a DBNull value; the message is
            ' the translated "Code" followed directly by the translated "Err_MustHaveAValue".
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' params is ByRef, so a parameter set created here is returned to the caller; pID is used only
    ''' when the caller passed no params, and the inner Execute always receives 0 because any ID now
    ''' travels inside params.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name

        End Select

        ISAFObject_Execute = mData.Execute(name, params, 0)
    End Function


    ''' <summary>
    ''' Called only from the SAFConnect setter, after mData exists. Clearing first makes the field
    ''' list exactly the set added below, in this order.
    ''' </summary>
    Private Sub InitFields()
        Dim mFields As ISAFFields
        Dim mField As ISAFField

        mFields = mData.Fields
        mFields.Clear()
        mField = mFields.newField
        With mField
            .Name = "ID"
            .FType = SAFLong
            ' ID is the key and primary index, which matches the "Clustered" and "Primary" entries
            ' reported by Attributes(SAF_INDEXES).
            .Attributes(DBKeyField) = True
            .Attributes(ReadOnlyField) = True
            .IndexType = SAFPrimaryIndex
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            ' Read-only here; Update still writes it to clear bit &H100 on every save.
            .Name = "SYS_FLAGS"
            .FType = SAFShort
            .Attributes(ReadOnlyField) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "RECORD_STATE"
            .FType = SAFText
            .Size = 1
            .Attributes(ResourceField) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            ' Read-only for callers; Update overwrites it with Now before every save.
            .Name = "TS"
            .FType = SAFDate
            .Attributes(ReadOnlyField) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "NAME"
            .FType = SAFText
            .Size = 127
            .Attributes(RequiredField) = True
            .Attributes(ResourceField) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            ' Update fills DXCODE through GetDXCode when it is empty, and can copy CODE into it,
            ' so both paths must keep it unique.
            .Name = "DXCODE"
            .FType = SAFText
            .Size = 127
            .Attributes(RequiredField) = True
            .Attributes(ResourceField) = True
            ' Unique index. Keep it matching the unique U_MRRoute_DXCODE descriptor.
            .IndexType = SAFUniqueIndex
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "DURATIONEND"
            .FType = SAFDate
            .Attributes(ResourceField) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "DURATIONBEGIN"
            .FType = SAFDate
            .Attributes(ResourceField) = True
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "DESCRIPTION"
            .FType = SAFMemo
            .Attributes(ResourceField) = True
        End With
        mFields.Add(mField)


        mField = mFields.newField
        With mField
            ' IsValid also rejects a null or empty Code, on top of the RequiredField attribute.
            .Name = "CODE"
            .FType = SAFText
            .Size = 127
            .Attributes(RequiredField) = True
            .Attributes(ResourceField) = True
            ' Unique index. Keep it matching the unique U_MRRoute_CODE descriptor.
            .IndexType = SAFUniqueIndex
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            ' Owned, clustered member link to MROPERATION rows; the link property pairs the child
            ' column IDMRROUTE with this record's ID, which matches the query IDMRROUTE=<?>.
            .Name = "MROPERATION"
            .FType = SAFLink
            .LinkObject = "MROPERATION"
            .LinkAttributes = LinkClustered Or LinkMembers Or LinkOwned
            .LinkQuery = "IDMRROUTE=<?>"
            With .LinkProperty
                .Name = "IDMRROUTE"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)

        mField = mFields.newField
        With mField
            .Name = "MRROUTEARTREL"
            .FType = SAFLink
            .LinkObject = "MRROUTEARTREL"
            .LinkAttributes = LinkClustered Or LinkMembers Or LinkOwned
            .LinkQuery = "IDMRROUTE=<?>"
            With .LinkProperty
                .Name = "IDMRROUTE"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)


        mField = mFields.newField
        With mField
            ' Unlike the two links above, this one has only LinkMembers, with no clustered or
            ' owned flags.
            .Name = "MRBOM"
            .FType = SAFLink
            .LinkObject = "MRBOM"
            .LinkAttributes = LinkMembers
            .LinkQuery = "IDMRROUTE=<?>"
            With .LinkProperty
                .Name = "IDMRROUTE"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)


        ' Base query that returns every MRROUTE column; callers can replace it through the Query
        ' property.
        mData.Query = "SELECT * FROM MRROUTE"

    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name for this object, independent of the inner object's own SAFType.
            ISAFObject_SAFType = "MRRoute"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' DXCode, TS and SYS_FLAGS are written before the uniqueness check, so CheckUniqueFields sees
    ''' the final DXCode value.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim uniqueFieldsError As String

        If IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            ' When DXCode already has a value, it is replaced by Code only if the admin option
            ' UpdateRegisterXML in the GDocument group is set; the default passed is 0.
            If mSAFConnect.GetUserOption(SAFAdmin, "GDocument", "UpdateRegisterXML", 0, False) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        mData.Field("TS") = Now
        ' x And (x Xor &H100) clears bit &H100 and keeps every other bit. For example, &H105 Xor
        ' &H100 is &H005, and &H105 And &H005 is &H005; a value without the bit, such as &H005,
        ' stays &H005.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100)

        ' A non-empty result is the duplicate message. The pending edit is cancelled, the new-record flag is
        ' cleared and the message is stored, so the caller gets False and the user's changes are
        ' discarded.
        uniqueFieldsError = CheckUniqueFields(mData)
        If uniqueFieldsError <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(SAFOIsNew) = False
            mData.Attributes(SAFErrorDescription) = uniqueFieldsError
            ' The message is stored both on the inner object and in mErrorDescription, because
            ' this class's Attributes getter returns only its own copy.
            mErrorDescription = uniqueFieldsError
            ISAFObject_Update = False
        Else
            ISAFObject_Update = mData.Update
        End If
    End Function

    ''' <summary>
    ''' Update also calls this on a duplicate, so any change here affects that rejection path.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' This member and the navigation members below pass their arguments straight to the inner
    ''' object and add no logic.
    ''' </summary>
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
    ''' The defaults are repeated here, so a caller omitting arguments gets memberQuery True, deep
    ''' False and localQuery False.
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards the name unchanged; only the setter interprets a dotted name as
    ''' "linkfield.subfield".
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            Dim pos As Integer
            Dim objLink As ISAFObject

            ' Object references other than strings are assigned as references. Strings and plain
            ' values go through the Field setter or a subobject.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' pos is 1-based and 0 means no dot. For "MROPERATION.CODE", pos is 12, Left$
                ' gives "MROPERATION" and Mid$ gives "CODE". Only the first dot splits the name;
                ' the rest goes to the linked object.
                pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                If pos > 0 Then
                    ' SAF_FORCE_LINK is set before the link field is read, so the linked object is
                    ' requested in that forced mode.
                    mData.Attributes(SAF_FORCE_LINK) = True
                    objLink = mData.Field(Left$(pIndex, pos - 1))
                    objLink.Field(Mid$(pIndex, pos + 1)) = Value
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

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers several attributes itself and forwards every other index to the inner
    ''' object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As SAFParamsTypeLib.ISAFParams
            Dim relations(,) As Object

            Select Case index
                ' Builds index descriptions: ID as clustered and primary, plus two single-field
                ' unique indexes whose names must match the notes on DXCODE and CODE in
                ' InitFields.
                Case SAF_INDEXES
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"

                    ParamsValue(params, "U_MRRoute_DXCODE", "Unique") = True
                    ParamsValue(params, "U_MRRoute_DXCODE", "Field_1") = "DXCODE"

                    ParamsValue(params, "U_MRRoute_CODE", "Unique") = True
                    ParamsValue(params, "U_MRRoute_CODE", "Field_1") = "CODE"

                    ISAFObject_Attributes = params

                Case SAFRelations
                    ' ReDim bounds are inclusive, so this gives 7 rows and 3 columns: the related
                    ' object name, its column referring to a route, and a Boolean flag.
                    ReDim relations(6, 2)
                    relations(0, 0) = "MROperation" : relations(0, 1) = "IDMRROUTE" : relations(0, 2) = False
                    ' The flag is False only in the two rows for the owned links
                    ' MROperation.IDMRROUTE and MRRouteArtRel; the other five rows have True.
                    relations(1, 0) = "SDOrderRow" : relations(1, 1) = "IDMRROUTE" : relations(1, 2) = True
                    relations(2, 0) = "MROperation" : relations(2, 1) = "IDFROMROUTE" : relations(2, 2) = True
                    relations(3, 0) = "MOOperation" : relations(3, 1) = "IDMRROUTE" : relations(3, 2) = True
                    relations(4, 0) = "MRRouteArtRel" : relations(4, 1) = "IDMRROUTE" : relations(4, 2) = False
                    relations(5, 0) = "MRBOM" : relations(5, 1) = "IDMRROUTE" : relations(5, 2) = True
                    relations(6, 0) = "MOOrder" : relations(6, 1) = "IDMRROUTE" : relations(6, 2) = True
                    ISAFObject_Attributes = relations

                Case SAFErrorDescription
                    ISAFObject_Attributes = mErrorDescription

                ' These report False regardless of the inner object's own value.
                Case CanUpdate
                    ISAFObject_Attributes = False

                Case CanDelete
                    ISAFObject_Attributes = False

                Case ShowMessage
                    ' This attribute is a fixed value and is not read from the inner object.
                    ISAFObject_Attributes = 1049

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)

            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same rule as the Field setter: non-string object references use reference
            ' assignment, and values use the Attributes setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, not in this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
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
            ' The connection is replaced on every assignment, but the inner object is created and
            ' initialised only on the first one, so later assignments do not reach mData.
            mSAFConnect = Value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets its Parent and connection before InitFields runs, so field
                ' setup happens on a fully attached object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' A plain stored reference that is never passed to mData, whose Parent remains this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
