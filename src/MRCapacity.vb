' Defines capacity records as a COM-visible business object that wraps a generic data object
' supplied by the connection and forwards almost every ISAFObject member to it. Setting SAFConnect
' is the entry point: the first assignment creates the inner object, makes this class its parent
' and builds the field schema and query. Every other member dereferences mData, so SAFConnect must
' be set first. The class's own logic is the Code check in IsValid, the DXCode, TS and flag
' handling plus uniqueness check in Update, and the index, relation and error answers in
' Attributes. IsValid, Update and the Attributes getter share mErrorDescription. Option Compare
' Text makes the string comparisons here, such as Select Case name and the = "" tests,
' case-insensitive.
Option Compare Text
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
<System.Runtime.InteropServices.ProgId("MRCapacity_NET.MRCapacity"), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True)> Public Class MRCapacity
    Implements ISAFObject
    ''' <summary>
    ''' Connection given through the SAFConnect property; it supplies translations, new parameter
    ''' sets, user options and the inner data object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner data object that receives nearly every call; it stays Nothing until SAFConnect is
    ''' first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned only; the inner object's Parent is set to this instance, not to this
    ''' value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text, written by IsValid and Update and returned by
    ''' Attributes(SAFErrorDescription) in place of the inner object's own text.
    ''' </summary>
    Private mErrorDescription As String = ""
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements IsafObject.IsValid
        Get
            ' An invalid inner object takes precedence, and its error text is copied so callers
            ' read it through this object.
            If (Not mData.IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            Else
                ' At EOF there is no current record to check, so the object counts as valid.
                If mData.EOF Then Return True
                ' OrElse stops a DBNull from reaching the = "" comparison; a Code made only of
                ' spaces is not equal to "" and passes.
                If (IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "") Then
                    ' The translated field name and the translated message are joined with no
                    ' separator between them.
                    mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                    Return False
                Else
                    Return True
                End If

            End If
        End Get
    End Property
    Private Overloads Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SafParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A new parameter set is made only when none is passed; because params is ByRef, a
        ' caller's variable holding Nothing receives it. pID is written under the path ID/1 only
        ' when it is nonzero, and it is ignored whenever the caller supplies params.
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.NewISAFParams
            If (pID <> 0) Then
                ParamsValue(params, {"ID", "1"}) = pID
            End If
        End If
        Select Case name
            ' No name is handled here, so every command goes to the inner object; a named Case
            ' placed above Case Else would intercept that command.
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function
    ''' <summary>
    ''' Rebuilds the schema from scratch: Clear removes existing definitions, then each field is
    ''' created with NewField, configured and added. It runs once, from the first SAFConnect
    ''' assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim mFields As ISAFFields
        Dim mField As ISAFField
        mFields = mData.Fields
        mFields.Clear()
        mField = mFields.NewField
        With mField
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            ' ID is the primary key, and its value is what both link fields below pass to the
            ' linked objects through their LinkProperty.
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrIndexed) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrIndexed) = True
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFText
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrProtectedOnInsert) = True
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "TS"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrIndexed) = True
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "NAME"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrMustHaveValue) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrProtectedOnInsert) = True
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "HOLIDAYS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrProtectedOnInsert) = True
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "DXCODE"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrMustHaveValue) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrProtectedOnInsert) = True
            ' The unique index on DXCODE, and the one on CODE below, must stay in step with the
            ' U_MRCapacity_DXCODE and U_MRCapacity_CODE entries returned by
            ' Attributes(SAF_INDEXES).
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrProtectedOnInsert) = True
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "CODE"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrMustHaveValue) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFldAttrProtectedOnInsert) = True
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            ' Links capacity rows through IDMRCAPACITY = ID. The Owned attribute here, absent on
            ' MRWORKCENTRE, matches the False third column for MRCapacityRow in the SAFRelations
            ' table.
            .Name = "MRCAPACITYROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRCAPACITYROW"
            .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
            .LinkQuery = "IDMRCAPACITY=<?>"
            With mField.LinkProperty
                .Name = "IDMRCAPACITY"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)
        mField = mFields.NewField
        With mField
            .Name = "MRWORKCENTRE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRWORKCENTRE"
            .LinkAttributes = LinkAttributeEnum.LinkMembers
            .LinkQuery = "IDMRCAPACITY=<?>"
            With mField.LinkProperty
                .Name = "IDMRCAPACITY"
                .Value = "ID"
            End With
        End With
        mFields.Add(mField)
        ' The base query is set after the field list is complete.
        mData.Query = "SELECT * FROM MRCAPACITY"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements IsafObject.SAFType
        Get
            Return "MRCapacity"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements IsafObject.Init
        Return mData.Init
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements IsafObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function
    Private Function ISAFObject_Update() As Boolean Implements IsafObject.Update
        ' An empty or null DXCode is generated by GetDXCode. When one exists, it is overwritten
        ' with Code only if the user option UpdateRegisterXML under GDocument is set; its default
        ' of 0 gives CBool False, so by default an existing DXCode is kept.
        If (IsDBNull(mData.Field("DXCode")) OrElse mData.Field("DXCode") = "") Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            If CBool(mSAFConnect.GetUserOption(,
                                                "GDocument",
                                                "UpdateRegisterXML", 0)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If

        ' TS is stamped with the local time on every update attempt; a later CancelUpdate drops it
        ' along with the rest of the edit.
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears only bit 256 and keeps all others. For example, 257 gives 257
        ' And 1 = 1, and 5 gives 5 And 261 = 5. SYS_FLAGS must hold a number, because CInt on
        ' DBNull throws.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)
        Dim uniqueFieldsError As String
        ' The uniqueness check runs after DXCode and TS are filled, so a generated DXCode is
        ' checked too. On a clash the pending edit is cancelled, and the error is stored on mData,
        ' where IsValid later reads it, and in this object's ErrorDescription.
        uniqueFieldsError = CheckUniqueFields(mData)
        If (uniqueFieldsError <> "") Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjAttrIsValid) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = uniqueFieldsError
            mErrorDescription = uniqueFieldsError
            Return False
        End If
        ' Reached only when no unique field clashes; the inner object's Update result is returned
        ' as is.
        ISAFObject_Update = mData.Update
    End Function
    ''' <summary>
    ''' Also called by Update to discard the pending edit when a uniqueness check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements IsafObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements IsafObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements IsafObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements IsafObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements IsafObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements IsafObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements IsafObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements IsafObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements IsafObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements IsafObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements IsafObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements IsafObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal Fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements IsafObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, Fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements IsafObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements IsafObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings go through the object assignment. Strings and value types
            ' go through the Field setter. An object passed with a dotted name is not split.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name sets a field on a linked object, splitting at the first dot only.
                ' For "MRWORKCENTRE.NAME", Pos is 13, so field NAME is set on the object read from
                ' field MRWORKCENTRE. With "A.B.C", the linked object receives "B.C".
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' SAF_FORCE_LINK is set before the link field is read and is not reset
                    ' afterwards.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim Pos As Integer
                    Pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim objLink As ISAFObject
                    objLink = mData.Field(Left(pIndex, Pos - 1))
                    objLink.Field(Mid(pIndex, Pos + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements IsafObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements IsafObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements IsafObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements IsafObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements IsafObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements IsafObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements IsafObject.Attributes
        Get
            Dim params As SafParamsTypeLib.ISAFParams
            ' Indexes, relations, the error text and three fixed values are answered here; every
            ' other attribute is read from the inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' A fresh parameter set is built on each call: ID is both the clustered and
                    ' the primary index, and each unique index lists one field under Field_1.
                    params = mSAFConnect.Parent.NewISAFParams
                    ParamsValue(params, {"Clustered"}) = "ID"
                    ParamsValue(params, {"Primary"}) = "ID"
                    ParamsValue(params, {"U_MRCapacity_DXCODE", "Unique"}) = True
                    ParamsValue(params, {"U_MRCapacity_DXCODE", "Field_1"}) = "DXCODE"

                    ParamsValue(params, {"U_MRCapacity_CODE", "Unique"}) = True
                    ParamsValue(params, {"U_MRCapacity_CODE", "Field_1"}) = "CODE"
                    Return params
                Case ISAFObjectAttributeEnum.SAFRelations
                    ' Bounds of 2 give a 3 by 3 array: one row per related object, holding its
                    ' name, the linking field and a flag. Only the first two rows have matching
                    ' link fields in InitFields.
                    Dim relations(2, 2) As Object
                    relations(0, 0) = "MRCapacityRow"
                    relations(0, 1) = "IDMRCAPACITY"
                    relations(0, 2) = False

                    relations(1, 0) = "MRWorkCentre"
                    relations(1, 1) = "IDMRCAPACITY"
                    relations(1, 2) = True
                    relations(2, 0) = "MRResource"
                    relations(2, 1) = "IDMRCAPACITY"
                    relations(2, 2) = True
                    Return relations
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns this object's own text, not the inner object's; Update writes both
                    ' so that either source reports a uniqueness clash.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.SAFObjAttrMapGetByIndex
                    Return (False)

                Case ISAFObjectAttributeEnum.SAFObjAttrMapClearBeforeUpdate
                    Return (False)

                Case ISAFObjectAttributeEnum.SAFObjAttrTypeVersionNumber
                    Return (1052)

                Case Else
                    Return mData.Attributes(index)    '' Delete this line to avoid delegation of attributes
            End Select
        End Get
        Set(ByVal Value As Object)
            ' As in the Field setter, objects other than strings use object assignment, and
            ' everything else uses the Attributes setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements IsafObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements IsafObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment builds the inner object. Its Parent and SAFConnect are set
            ' before InitFields so the schema is created on a connected object. Later assignments
            ' replace only mSAFConnect, and the inner object keeps the connection it received
            ' first.
            If (mData Is Nothing) Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Me.InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements IsafObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
