' Defines the work-centre business object as a thin shell around an inner ISAFObject (mData),
' which the connection creates and which carries the records, cursor and storage. Nearly every
' interface member is forwarded straight to mData. This class adds four things: the field and link
' layout, the Code check in IsValid, the DXCode, TS and SYS_FLAGS handling before Update, and
' fixed answers for index, relation and error attributes. SAFConnect must be assigned first,
' because that is where mData is created and its fields built; until then any member that touches
' mData fails on Nothing. With Option Compare Text, the Select Case, the = "" tests and InStr
' compare text without regard to case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("MRWorkCentre_NET.MRWorkCentre")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Partial Public Class MRWorkCentre
    Implements ISAFObject

    ''' <summary>
    ''' Assigned through the SAFConnect property; used here for translations, new parameter sets and
    ''' user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, on the first SAFConnect assignment; later assignments replace only mSAFConnect
    ''' and keep this object.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written by IsValid and by a refused Update, and returned by Attributes(SAFErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in order, and the first failure wins, so an invalid inner object reports its own
    ''' error before the Code check is reached.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' The inner object's error text is copied here so that Attributes(SAFErrorDescription)
            ' returns it.
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If

            ' Past the last record there is no current row, so nothing further is checked and the
            ' object counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' Both a database null and an empty string fail; CStr is reached only when the value
            ' is not DBNull, because OrElse short-circuits.
            If (IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "") Then
                ' The message is the translated "Code" label followed directly by the translated
                ' "Err_MustHaveAValue" text, with no separator added between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Because params is ByRef, a parameter set created here is handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        ' A caller-supplied parameter set is used unchanged, and pID is then ignored even when it
        ' is nonzero.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A nonzero pID is stored as value "ID" in section "1"; zero leaves the new set empty.
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' There is no named case, so every name, in any casing, reaches the inner Execute with an
        ' id of 0.
        Select Case name

            Case Else
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds mData's field list in the order it is added, then sets the base query; it is called
    ''' only from the SAFConnect setter, when mData is first created.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first means the list holds only the definitions below, whatever the inner
            ' object started with.
            .Clear()

            Dim field As ISAFField

            field = .newField()
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_VISIBLE) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_UNIQUE) = True
                ' This is the key that SAF_INDEXES reports as both Clustered and Primary.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_UNIQUE) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFText
                ' Holds a single character.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TYPE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_REQUIRED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "TS"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_UNIQUE) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "SETUPCOSTREF"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "SETUPCOST"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "OPERATORS"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "NAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_REQUIRED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "MODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_REQUIRED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "DXCODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_REQUIRED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
                ' Matches U_MRWorkCentre_DXCODE in SAF_INDEXES; Update fills it when it is empty.
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "COSTREF"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "COST"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "CODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_REQUIRED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_KERNELVIEW) = True
                ' Matches U_MRWorkCentre_CODE; IsValid rejects an empty value.
                .IndexType = IndexTypeEnum.SAFUniqueIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "IDMRCAPACITY"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_UNIQUE) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_ATTRIBUTE_NOTNULL) = True
                ' Matches the non-unique I_MRWorkCentre_IDMRCAPACITY index, and it is the value
                ' that the MRCAPACITY link below looks up by.
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "MRWORKCENTREOP"
                ' Rows of MRWORKCENTREOP whose IDMRWORKCENTRE equals this record's ID, owned by
                ' this record.
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTREOP"
                ' The flags are combined with Or, so the link is clustered, holds members and is
                ' owned all at once.
                .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMRWORKCENTRE=<?>"
                With .LinkProperty()
                    .Name = "IDMRWORKCENTRE"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "MRCAPACITY"
                ' Lookup link to the single MRCAPACITY row whose ID equals this record's
                ' IDMRCAPACITY.
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRCAPACITY"
                ' A lookup rather than a member list, unlike the two IDMRWORKCENTRE links.
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                    .Name = "ID"
                    .Value = "IDMRCAPACITY"
                End With
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "MRRESOURCE"
                ' Member link like MRWORKCENTREOP, but not owned.
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRRESOURCE"
                .LinkAttributes = LinkAttributeEnum.LinkMembers
                .LinkQuery = "IDMRWORKCENTRE=<?>"
                With .LinkProperty()
                    .Name = "IDMRWORKCENTRE"
                    .Value = "ID"
                End With
            End With
            .Add(field)

        End With
        ' This is only the base query; Order and Filter are held separately on mData through their
        ' own properties.
        mData.Query = "SELECT * FROM MRWORKCENTRE"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' A fixed type name, independent of the ProgId.
            Return "MRWorkCentre"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        ' An empty or null DXCode is generated; otherwise, when the user option is on, DXCode is
        ' copied from Code on every save.
        If (IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "") Then
            ' The second argument is passed as an empty string.
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf (mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        ' The timestamp is local time and is set on each save attempt, including one later refused
        ' by the unique check.
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears only bit 256. For example, 261 Xor 256 gives 5 and 261 And 5
        ' gives 5; for 5, 5 Xor 256 gives 261 and 5 And 261 stays 5.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256) '0x0100
        Dim uniqueFieldsError As String

        ' An empty string means no clash; any other text is the error to report.
        uniqueFieldsError = CheckUniqueFields(mData)
        If (uniqueFieldsError <> "") Then
            ' Pending edits are dropped and the record is no longer marked new, so the inner
            ' Update is never called on this path.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFOIsNew) = False
            ' The clashing field name is stored on mData and in mErrorDescription.
            mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = uniqueFieldsError
            mErrorDescription = uniqueFieldsError
            Return False
        End If

        ' The inner object does the storing, after all the preparation above.
        Return mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        ' Also used by Update to drop edits after a unique-field clash.
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        ' Both arguments pass through unchanged.
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            ' The count comes entirely from the inner object.
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        ' All three flags are forwarded unchanged, defaults included.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        ' The search string is passed through as given; this class does not parse it.
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        ' Forwarded as given; the layout built by InitFields is not reapplied.
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' The getter forwards the name as given, while the setter below splits dotted names across
    ''' links.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types too, so they are excluded here and take the name-parsing
            ' path together with numbers and dates.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits. For "MRCAPACITY.Code", pos is 11, so Left gives
                ' "MRCAPACITY" and Mid gives "Code"; any further dots stay in the name given to
                ' the linked object.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Set before the link field is read, so that reading it yields the linked
                    ' object that the value is written into.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    objLink.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            ' Sorting is kept entirely by mData.
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            ' The filter is kept by mData, apart from the base query.
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            ' Initially the SELECT set by InitFields, unless replaced through this property.
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            ' Cursor position is reported by the inner object.
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ' Bookmarks are mData's own and are passed back unchanged.
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Index, relation, error, select-all, document and help-context attributes are answered here;
    ''' every other index goes to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index

                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' Each index is a named section. "Unique" is set only on the two unique ones,
                    ' and each lists its column as Field_1, in line with the index types set in
                    ' InitFields.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()

                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"

                    ParamsValue(params, "U_MRWorkCentre_DXCODE", "Unique") = True
                    ParamsValue(params, "U_MRWorkCentre_DXCODE", "Field_1") = "DXCODE"

                    ParamsValue(params, "U_MRWorkCentre_CODE", "Unique") = True
                    ParamsValue(params, "U_MRWorkCentre_CODE", "Field_1") = "CODE"

                    ParamsValue(params, "I_MRWorkCentre_IDMRCAPACITY", "Field_1") = "IDMRCAPACITY"

                    Return params

                Case ISAFObjectAttributeEnum.SAFRelations
                    ' Each row gives a related object type, its foreign-key field (IDMRWORKCENTRE
                    ' in every row) and a Boolean.
                    Dim relations(,) As Object = New Object(,) { _
                     {"MOFillOrder", "IDMRWORKCENTRE", True}, _
                     {"MROperation", "IDMRWORKCENTRE", True}, _
                     {"MOOperation", "IDMRWORKCENTRE", True}, _
                     {"MRWorkCentreOp", "IDMRWORKCENTRE", False}, _
                     {"MRResource", "IDMRWORKCENTRE", True}, _
                     {"MOWorkOrder", "IDMRWORKCENTRE", True}, _
                     {"MPReportDay", "IDMRWORKCENTRE", False}, _
                     {"MPReportRow", "IDMRWORKCENTRE", False}, _
                     {"MPReportOperation", "IDMRWORKCENTRE", False} _
                    }

                    Return relations

                ' This is the text set by IsValid or by a refused Update.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription

                ' These three values are fixed and never consult mData.
                Case ISAFObjectAttributeEnum.SAF_ATTRIBUTE_SELECTALL
                    Return False

                Case ISAFObjectAttributeEnum.SAF_ATTRIBUTE_ISDOCUMENT
                    Return False

                Case ISAFObjectAttributeEnum.SAF_ATTRIBUTE_HELPCONTEXTID
                    Return 1051

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Every value is stored on mData, so setting SAFErrorDescription here does not change
            ' what the getter returns; Update therefore writes both places.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            ' The tag lives on mData.
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The first assignment creates mData, points its Parent back to this object and gives
            ' it the connection, and only then builds the fields.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject _
     Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            ' Returns whatever was last assigned, or Nothing.
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
