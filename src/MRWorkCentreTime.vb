' Wraps one MRWORKCENTRETIME record set as a COM-visible ISAFObject and passes almost every call
' to an engine object, mData, that the connection supplies. The SAFConnect setter must run before
' any other member, because it creates the engine, makes this object the engine's parent and calls
' InitFields to define the fields and base query. Navigation, editing and query members only
' forward to the engine. IsValid, Execute, the Field setter and Attributes add their own
' behaviour. Option Compare Text makes the plain string comparisons and InStr calls here
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' Makes ISAFObject the default COM interface, suppresses the generated class interface and
''' registers a ProgId so COM clients can create the class by name.
''' </summary>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ProgId("MRWorkCentreTime_NET.MRWorkCentreTime")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> Public Class MRWorkCentreTime
    Implements ISAFObject


    ''' <summary>
    ''' Its Parent supplies Translate and newISAFParams, so messages and parameter sets need this
    ''' connection to be set first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Stays Nothing until SAFConnect is assigned. Every forwarding member dereferences it.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Only stored and returned by the Parent property. The engine's own Parent is this object, not
    ''' this value.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Holds the text of the last IsValid failure. Nothing in this class clears it, so a later successful
    ''' check leaves the old text in place.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in a fixed order: engine validity, then end of data, then the required code. For
    ''' example, a DBNull code sets the error text to the translated word for "Code" joined directly
    ''' to the translated "Err_MustHaveAValue", with no separator added.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' When the engine itself is invalid, its error text is copied here so that reading
            ' SAFErrorDescription returns it.
            If Not (mData.IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            ' At EOF there is no current row to inspect, so the record set counts as valid.
            If mData.EOF() Then Return True
            'Code
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                Return False
            End If
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' When the caller passes no params, a new set is created, and pID is stored under the path
    ''' ID/1 only if it is nonzero. Because params is ByRef, the caller's variable then refers to
    ''' the new set. When params are supplied, pID is ignored. Example: Execute("X", Nothing, 42)
    ''' forwards a new set holding ID/1 = 42.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
        End If
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the thirteen field definitions in a fixed order, then the base query. It runs only
    ''' from the SAFConnect setter, when the engine is first created.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField
        With mData.Fields
            ' Clearing first ensures that the fields added below make up the whole structure.
            .Clear()
            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_READONLY) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NODELETE) = True
                ' ID is the read-only primary key. The SAF_INDEXES attribute also names it as the
                ' Primary and Clustered index.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryIndex
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NODELETE) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "SETUPDURATIONSTR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_CALCULATED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "SETUPDURATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "OPERATORS"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "NAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_CALCULATED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "MINQUANTITY"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "MAXQUANTITY"
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "DURATIONSTR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_CALCULATED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "DURATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "CODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_CALCULATED) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_SERVERCALC) = True
                ' The normal index on CODE matches the I_MRWorkCentreTime_CODE entry in
                ' SAF_INDEXES, so a rename has to change both places.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            Call .Add(newField)
            newField = .newField
            With newField
                .Name = "IDMRWORKCENTREOP"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_NODELETE) = True
                .Attributes(ISAFFieldAttributeEnum.SAF_FA_HIDDEN) = True
                ' Hidden key column whose value the MRWORKCENTREOP link field below is tied to.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
            End With
            Call .Add(newField)
            newField = .newField
            ' A lookup link to the MRWORKCENTREOP object. The link query's <?> placeholder is
            ' paired through LinkProperty with the local field IDMRWORKCENTREOP under the name ID.
            With newField
                .Name = "MRWORKCENTREOP"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTREOP"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRWORKCENTREOP"
                End With
            End With
            Call .Add(newField)
        End With
        ' Set after the fields are defined, and selects every column of the table.
        mData.Query = "SELECT * FROM MRWORKCENTRETIME"
    End Sub

    ''' <summary>
    ''' A fixed type name that matches the class part of the ProgId.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "MRWorkCentreTime"
        End Get
    End Property

    ''' <summary>
    ''' Forwards only. The fields were already defined when SAFConnect was set.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' This and the editing and navigation members below forward to the engine unchanged. None of
    ''' them calls IsValid in this class.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    ''' <summary>
    ''' All three flags are passed through with their defaults: member query on, deep off, local
    ''' off.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    ''' <summary>
    ''' The default of -1 rows and the other arguments reach the engine as given.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads always go straight to the engine. Only the setter treats dotted names specially.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference. Strings and other plain values
            ' go through the Field setter.
            If IsReference(value) AndAlso TypeOf (value) IsNot String Then
                mData.Field(pIndex) = value
            Else
                'If set property bag 
                If InStr(1, pIndex, ".") > 0 Then 'this is a property bag
                    ' Set before the link field is read, and left True afterwards.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim pos As Integer = InStr(1, pIndex, ".")
                    Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    objLink.Field(Mid(pIndex, pos + 1)) = value
                Else
                    ' Plain names with no dot go straight to the engine.
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order()
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter()
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query()
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Four keys are answered here. Every other key is read from the engine.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new params set is built on each read: ID serves as both Clustered and Primary,
                ' plus two named single-field indexes under Field_1. The names must stay in line
                ' with the IndexType flags set in InitFields.
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, New String() {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(params, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(params, New String() {"I_MRWorkCentreTime_CODE", "Field_1"}) = "CODE"
                    SAFServFunctions.ParamsValue(params, New String() {"I_MRWorkCentreTime_IDMRWORKCENTREOP", "Field_1"}) = "IDMRWORKCENTREOP"
                    Return params
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' This returns only this class's own validation text. A value set for
                    ' SAFErrorDescription goes to mData and is not returned here.
                    Return mErrorDescription
                ' SHOWNULLS and SAVEONESPATH always read False. The setter still forwards them to
                ' the engine, so a value written for them is not read back here.
                Case ISAFObjectAttributeEnum.SAF_OA_SHOWNULLS
                    Return False
                Case ISAFObjectAttributeEnum.SAF_OA_SAVEONESPATH
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Both branches hand the value to the engine unchanged.
            If IsReference(value) AndAlso TypeOf (value) IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The tag is stored by the engine, not by this class.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag()
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The engine is created lazily on the first assignment, and its Parent is set before its
    ''' connection and fields. A later assignment replaces mSAFConnect but keeps the existing engine
    ''' and does not reassign the engine's connection.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                ' The connection supplies the engine implementation that this class wraps.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain stored value that no other member here reads.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
