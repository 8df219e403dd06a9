' Defines a COM-visible business object for per-day report rows that exposes ISAFObject while
' handing almost all work to an inner ISAFObject held in mData. Assigning SAFConnect is the
' required first call: it fetches the inner implementation from the connection, makes this wrapper
' its parent and runs InitFields to build the field layout and base query. Every other member
' dereferences mData and so fails before that. Navigation, editing, querying and property calls
' pass straight through. The wrapper adds its own index description, a captured error text, fixed
' modified and updatable flags, an EOF rule in IsValid and dotted-path assignment in Field.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' object only through ISAFObject. The members are Private, so .NET callers must likewise cast to
''' the interface.
''' </summary>
<ProgId("MPReportDay_NET.MPReportDay")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
Public Class MPReportDay
	Implements ISAFObject

	''' <summary>
	''' Connection set through SAFConnect; Execute and the SAF_INDEXES attribute use its Parent to
	''' create parameter sets.
	''' </summary>
	Dim mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner implementation that stores the data and does the real work; it is Nothing until
	''' SAFConnect is first assigned and is created only once.
	''' </summary>
	Dim mData As ISAFObject
	Dim mParent As ISAFObject
	''' <summary>
	''' Written only by IsValid when the inner object reports invalid, and returned by Attributes
	''' for SAFErrorDescription; it is never cleared, so it keeps the last failure text.
	''' </summary>
	Dim mErrorDescription As String = ""
	
	''' <summary>
	''' Forwards a named command to the inner object. With no parameter set, a new one is created
	''' and, for a non-zero pID, an ID entry is filled from it; because params is ByRef the caller
	''' receives that new set. A supplied params is forwarded unchanged and pID is then ignored.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
		End If
		Return mData.Execute(name, params)
	End Function
	
	'Description: Initialize object fields and attributes and own query
	Private Sub InitFields()
		Dim fs As ISAFFields
        Dim field As ISAFField
        Dim linkField As ISAFField
		Dim p As ISAFProperty
		
        fs = mData.Fields
		' Clearing first makes the structure exactly the fields added below, even if the inner
		' object already held some.
		fs.Clear()
        
        ' Initialize data structure
        field = fs.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            ' ID is the key. Its index matches the "Primary" and "Clustered" entries in
            ' SAF_INDEXES.
            .Attributes(ISAFFieldAttributeEnum.saFieldKey) = True
            .Attributes(ISAFFieldAttributeEnum.saFieldUpdatable) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        fs.Add(field)

        field = fs.newField()
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.saFieldUpdatable) = True
        End With
        fs.Add(field)

        field = fs.newField()
        With field
            .Name = "HOURCOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.saFieldNondefault) = True
        End With
        fs.Add(field)

        field = fs.newField()
        With field
            .Name = "CDAY"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.saFieldNondefault) = True
        End With
        fs.Add(field)

        field = fs.newField()
        With field
            .Name = "IDMPREPORT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.saFieldUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saFieldRequired) = True
            ' A duplicated index allows many day rows per report. It corresponds to
            ' I_MPReportDay_IDMPREPORT in SAF_INDEXES, so the two must stay in step.
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fs.Add(field)

        field = fs.newField()
        With field
            .Name = "IDMRWORKCENTRE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.saFieldUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saFieldRequired) = True
        End With
        fs.Add(field)

        ' The link property named ID is set to the name of the local key field, so the MPREPORT
        ' lookup through ID=<?> is tied to IDMPREPORT; MRWORKCENTRE below repeats the pattern with
        ' IDMRWORKCENTRE.
        linkField = fs.newField()
        With linkField
            .Name = "MPREPORT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MPREPORT"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            p = .LinkProperty
            p.Name = "ID"
            p.Value = "IDMPREPORT"
        End With
        fs.Add(linkField)

        linkField = fs.newField()
        With linkField
            .Name = "MRWORKCENTRE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRWORKCENTRE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            p = .LinkProperty
            p.Name = "ID"
            p.Value = "IDMRWORKCENTRE"
        End With
        fs.Add(linkField)

        ' The base query is set only after all fields exist and reads every column of MPREPORTDAY.
        mData.Query = "SELECT * FROM MPREPORTDAY"
		
	End Sub
	
	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "MPReportDay"
		End Get
	End Property
	
	Private Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init
	End Function
	
	''' <summary>
	''' Record operations from here to GetRows pass straight to mData, so their results and failures
	''' are those of the inner object.
	''' </summary>
	Private Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew
	End Function
	
	Private Function Update() As Boolean Implements ISAFObject.Update
		Update = mData.Update
	End Function
	
	Private Function CancelUpdate As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Delete = mData.Delete
	End Function
	
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Move = mData.Move(off, start)
	End Function
	
	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		FirstRec = mData.FirstRec
	End Function
	
	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		LastRec = mData.LastRec
	End Function
	
	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		PrevRec = mData.PrevRec
	End Function
	
	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		NextRec = mData.NextRec
	End Function
	
	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property
	
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Reading delegates directly. Writing picks one of three paths in order, so a non-string
	''' reference is always assigned whole, even when pIndex contains a dot.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			'* SET pIndex of object
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				'        Persistent object where value is the referenced object
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
				'       Allow set graph field (Object.Field_1.Field_2)
				mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
				
				' Splits at the first dot only: for pIndex "A.B.C", pos is 2, the linked object
				' comes from field "A" and receives "B.C" as its field name. SAF_FORCE_LINK, set
				' just above, stays set on the inner object afterwards.
				Dim pos As Integer
				pos = InStr(1, pIndex, ".", CompareMethod.Binary)
				
				Dim objLink As ISAFObject
				' The left part must name a link field that yields an ISAFObject; the value is
				' then written on that linked object, not on this row.
				objLink = mData.Field(Left(pIndex, pos - 1))
				objLink.Field(Mid(pIndex, pos + 1)) = Value
			Else
				' Strings and value types go through the Field setter, while non-string references take
				' the Set-style branch above.
				mData.Field(pIndex) = Value
			End If
		End Set
	End Property
	
	''' <summary>
	''' Order, Filter and Query are stored on the inner object; setting Query replaces the base
	''' query written by InitFields.
	''' </summary>
	Private Property Order() As String Implements ISAFObject.Order
		Get
			Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Private Property Filter() As String Implements ISAFObject.Filter
		Get
			Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
	Private Property Query() As String Implements ISAFObject.Query
		Get
			Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
	Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
		Get
			BOF = mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
		Get
			EOF = mData.EOF
		End Get
	End Property
	
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			'Returns false if the object have been deleted or if the position do not correspond to an element
			Dim ret As Boolean
			ret = mData.IsValid
			If Not ret Then mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
			' At EOF this reports True whatever the inner check said, so a position past the last
			' record counts as valid; the error text above is still captured whenever the inner
			' check fails.
			If mData.EOF Then
				Return True
			Else
				Return ret
			End If
		End Get
	End Property
	
	Private Property Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	''' <summary>
	''' Answers four attributes itself and forwards the rest. saObjectModified and saObjectUpdatable
	''' are always False here, whatever the inner object's state.
	''' </summary>
	Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim oParams As ISAFParams
			Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' A new parameter set is built on every read, naming ID as the clustered and
                    ' primary index and one secondary index on IDMPREPORT.
                    oParams = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(oParams, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(oParams, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(oParams, "I_MPReportDay_IDMPREPORT", "Field_1") = "IDMPREPORT"
                    Return oParams

                Case ISAFObjectAttributeEnum.SAFErrorDescription
					' Returns the text captured by IsValid, not the inner object's current error
					' description.
					Return mErrorDescription
				Case ISAFObjectAttributeEnum.saObjectModified
					Return False
				Case ISAFObjectAttributeEnum.saObjectUpdatable
					Return False
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Non-string object references are assigned by reference, and everything else goes
			' through the Attributes setter.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				'       Other objects
				mData.Attributes(index) = Value
			Else
				'    Normal variant attributes
				mData.Attributes(index) = Value
			End If
		End Set
	End Property
	
	Private Property Tag() As Object Implements ISAFObject.Tag
		Get
			Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			' Only the first assignment creates mData and runs InitFields; later assignments
			' change mSAFConnect but leave the inner object on its original connection.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' The inner object gets this wrapper as its parent before its connection is
				' assigned and its fields are built.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				'        Add initialization code for fields and query
				InitFields()
			End If
		End Set
	End Property
	
	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			' Held only in this wrapper; the inner object's parent stays this wrapper, not this
			' value.
			mParent = Value
		End Set
	End Property
    End Class
