' Defines a COM-visible record object for the MOMATERIAL table that wraps a generic ISAFObject
' obtained from the connection and forwards almost every interface member to it. The first
' assignment to SAFConnect creates that inner object, points its Parent back at this wrapper,
' declares the field layout and sets the base SELECT query, so SAFConnect must be set before any
' other member is used. A few members add their own behaviour. Execute fills in default
' parameters, the Field setter resolves dotted names through link fields, IsValid keeps the last
' error text, and Attributes answers index layout, EOF and BOF itself.
Option Explicit On
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None plus ComDefaultInterface means COM clients see only the ISAFObject
''' members, reached through the MOMaterial_NET.MOMaterial ProgId.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("MOMaterial_NET.MOMaterial")> _
Public Class MOMaterial
   Implements ISAFObject

   ''' <summary>
   ''' Connection handed in through SAFConnect; its Parent supplies new ISAFParams and it creates
   ''' the inner object.
   ''' </summary>
   Private mSAFConnect As ISAFConnect
   ''' <summary>
   ''' Inner generic object that stores the rows and does the real work; Nothing until SAFConnect is
   ''' first assigned.
   ''' </summary>
   Private mData As ISAFObject
   Private mParent As ISAFObject
   ''' <summary>
   ''' Error text copied by IsValid and returned by Attributes(SAFErrorDescription); empty until a
   ''' validity check fails.
   ''' </summary>
   Private mErrorDescription As String = ""

   ''' <summary>
   ''' When the caller passes no params, a fresh set is created and, for any nonzero pID, "ID" under
   ''' "1" is set to it. For example, Execute("X", , 5) sends ID=5. Because params is ByRef, the
   ''' caller gets back the created object. If params is supplied, pID is ignored.
   ''' </summary>
   Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
      If params Is Nothing Then
         params = mSAFConnect.Parent.newISAFParams
         If pID Then
            SAFServFunctions.ParamsValue(params, "ID", "1") = pID
         End If
      End If
      ISAFObject_Execute = mData.Execute(name, params)
   End Function

   ''' <summary>
   ''' Clear runs first so a repeated call rebuilds the layout instead of appending duplicates. Each
   ''' block asks the collection for a new field, configures it, then adds it.
   ''' </summary>
   Private Sub InitFields()
      Dim newField As ISAFField
      With mData.Fields
         .Clear()
         newField = .newField
         With newField
            .Name = "ID"
            .FType = SAFLong
            ' ID is the auto-incremented primary key; Attributes(SAF_INDEXES) reports the same
            ' column as both clustered and primary.
            .Attributes(SAFFieldPrimaryKey) = True
            .Attributes(SAFFieldAutoIncrement) = True
            .IndexType = SAFPrimaryIndex
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "SYS_FLAGS"
            .FType = SAFShort
            .Attributes(SAFFieldAutoIncrement) = True
         End With
         .Add(newField)

         newField = .newField
         With newField
            ' REALQUANTITY, QUANTITY and DESCRIPTION carry the Synthetic attribute, unlike the ID
            ' columns.
            .Name = "REALQUANTITY"
            .FType = SAFDecimal
            .Attributes(SAFFieldSynthetic) = True
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "QUANTITY"
            .FType = SAFDecimal
            .Attributes(SAFFieldSynthetic) = True
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "DESCRIPTION"
            .FType = SAFMemo
            .Attributes(SAFFieldSynthetic) = True
         End With
         .Add(newField)

         newField = .newField
         With newField
            ' The five ID* columns are read-only foreign keys. Only IDMOCOMPLETION, IDDDSTOREDROW
            ' and IDGRARTICLE get a normal index, matching the three named indexes listed under
            ' SAF_INDEXES.
            .Name = "IDMOCOMPLETION"
            .FType = SAFLong
            .Attributes(SAFFieldAutoIncrement) = True
            .Attributes(SAFFieldReadOnly) = True
            .IndexType = SAFNormalIndex
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "IDGRUNIT"
            .FType = SAFLong
            .Attributes(SAFFieldAutoIncrement) = True
            .Attributes(SAFFieldReadOnly) = True
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "IDDDSTOREDROW"
            .FType = SAFLong
            .Attributes(SAFFieldAutoIncrement) = True
            .Attributes(SAFFieldReadOnly) = True
            .IndexType = SAFNormalIndex
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "IDGRARTICLE"
            .FType = SAFLong
            .Attributes(SAFFieldAutoIncrement) = True
            .Attributes(SAFFieldReadOnly) = True
            .IndexType = SAFNormalIndex
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "IDDRSTORE"
            .FType = SAFLong
            .Attributes(SAFFieldAutoIncrement) = True
            .Attributes(SAFFieldReadOnly) = True
         End With
         .Add(newField)

         ' Each link field below is a lookup into the object named by LinkObject. Its LinkProperty
         ' pairs that object's ID with one of the ID* columns above, used by the "ID=<?>" query.
         ' Renaming an ID* column means updating the matching LinkProperty value.
         newField = .newField
         With newField
            .Name = "MOCOMPLETION"
            .FType = SAFLink
            .LinkObject = "MOCOMPLETION"
            .LinkAttributes = laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDMOCOMPLETION"
            End With
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "GRUNIT"
            .FType = SAFLink
            .LinkObject = "GRUNIT"
            .LinkAttributes = laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRUNIT"
            End With
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "DDSTOREDROW"
            .FType = SAFLink
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDDDSTOREDROW"
            End With
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "GRARTICLE"
            .FType = SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRARTICLE"
            End With
         End With
         .Add(newField)

         newField = .newField
         With newField
            .Name = "DRSTORE"
            .FType = SAFLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDDRSTORE"
            End With
         End With
         .Add(newField)
      End With

      ' Set after the fields are defined; callers can replace it through the Query property.
      mData.Query = "SELECT * FROM MOMATERIAL"
   End Sub

   Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
      Get
         ' Fixed type name, independent of the table or ProgId.
         ISAFObject_SAFType = "MOMaterial"
      End Get
   End Property

   ''' <summary>
   ''' From here down to EOF, the members only delegate to the inner object, so navigation, editing,
   ''' searching and paging behave exactly as the generic implementation does.
   ''' </summary>
   Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
      ISAFObject_Init = mData.Init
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
      ISAFObject_Delete = mData.Delete
   End Function

   ''' <summary>
   ''' off and start are passed through unchanged; a missing start reaches the inner object as
   ''' Nothing.
   ''' </summary>
   Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
      ISAFObject_Move = mData.Move(off, start)
   End Function

   Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
      ISAFObject_FirstRec = mData.FirstRec
   End Function

   Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
      ISAFObject_LastRec = mData.LastRec()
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
   ''' Defaults requery members but not deeply, and not locally; all three flags go to the inner
   ''' object as given.
   ''' </summary>
   Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, _
                                          Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
      ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
   End Function

   Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindForward) As Boolean Implements ISAFObject.Find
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
   ''' rows defaults to -1 and bookmarks are included unless the caller says otherwise.
   ''' </summary>
   Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
   End Function

   Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
      Get
         ISAFObject_Fields = mData.Fields
      End Get
   End Property

   ''' <summary>
   ''' Reads return the inner field directly, including link fields that hold related objects.
   ''' </summary>
   Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
      Get
         Return mData.Field(pIndex)
      End Get
      Set(ByVal Value As Object)
         ' Object references other than strings are assigned by reference. Strings and value types
         ' go through the Field setter.
         If IsReference(Value) AndAlso Not TypeOf Value Is String Then
            ' Non-string references are stored as they are, even when pIndex contains a dot.
            mData.Field(pIndex) = Value
         Else
            ' A dotted name such as "GRUNIT.CODE" is split at the first dot only (dotPos 7). The
            ' link field "GRUNIT" is fetched as an ISAFObject and "CODE" is set on it, so the part
            ' before the dot must name a field holding an object.
            If InStr(1, pIndex, ".") > 0 Then
               'PR a sub-attribute
               mData.Attributes(SAF_FORCE_LINK) = True
               Dim dotPos = InStr(1, pIndex, ".")
               Dim obj As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
               obj.Field(Mid(pIndex, dotPos + 1)) = Value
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

   ''' <summary>
   ''' Returns True at EOF once the inner object reports valid. For a valid current row, the inner
   ''' IsValid is queried a second time for the result.
   ''' </summary>
   Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
      Get
         ' The last error is copied here so Attributes(SAFErrorDescription) can return it. The copy
         ' is refreshed only on failure, so it keeps the old text after a later valid check.
         If Not mData.IsValid Then
            mErrorDescription = mData.Attributes(SAFErrorDescription)
            Return False
         Else
            If mData.EOF Then
               'PR EOF
               Return True
            End If
         End If
         Return mData.IsValid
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
   ''' Several index keys answer locally; all other attributes come from the inner object.
   ''' </summary>
   Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
         Dim params As ISAFParams
         Select Case index
            Case SAF_INDEXES
               ' A new params set is built on every read. The three named indexes must stay in
               ' step with the IndexType settings in InitFields.
               params = mSAFConnect.Parent.newISAFParams
               SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
               SAFServFunctions.ParamsValue(params, "Primary") = "ID"
               SAFServFunctions.ParamsValue(params, "I_MOMaterial_IDMOCOMPLETION", "Field_1") = "IDMOCOMPLETION"
               SAFServFunctions.ParamsValue(params, "I_MOMaterial_IDDDSTOREDROW", "Field_1") = "IDDDSTOREDROW"
               SAFServFunctions.ParamsValue(params, "I_MOMaterial_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
               ISAFObject_Attributes = params
            Case SAFErrorDescription
               ' Returns text cached by IsValid, not the inner object's current error.
               ISAFObject_Attributes = mErrorDescription
            Case SAFObjectEOF
               ' SAFObjectEOF and SAFObjectBOF always read False here, whereas the EOF and BOF
               ' properties report the inner object's position.
               ISAFObject_Attributes = False
            Case SAFObjectBOF
               ISAFObject_Attributes = False
            Case Else
               ISAFObject_Attributes = mData.Attributes(index)
         End Select
      End Get
      Set(ByVal Value As Object)
         ' Every value, reference or not, is forwarded unchanged to the inner object.
         If IsReference(Value) AndAlso Not TypeOf Value Is String Then
            mData.Attributes(index) = Value
         Else
            mData.Attributes(index) = Value
         End If
      End Set
   End Property

   Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
      Get
         ISAFObject_Tag = mData.Tag
      End Get
      Set(ByVal Value As Object)
         mData.Tag = Value
      End Set
   End Property

   ''' <summary>
   ''' Only the first assignment creates the inner object. Later assignments replace mSAFConnect
   ''' here but leave the inner object on the connection it was first given.
   ''' </summary>
   Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
      Get
         Return mSAFConnect
      End Get
      Set(ByVal Value As ISAFConnect)
         mSAFConnect = Value
         If mData Is Nothing Then
            mData = mSAFConnect.GetISAFObjectImpl
            ' The inner object's Parent is this wrapper, so it calls back through these ISAFObject
            ' members.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect
            ' Runs after the inner object has its parent and connection, since field creation goes
            ' through mData.Fields.
            InitFields()
         End If
      End Set
   End Property

   ''' <summary>
   ''' Stored only on the wrapper; the inner object's Parent stays set to this instance.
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
