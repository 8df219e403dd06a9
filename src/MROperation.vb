' Exposes the MROPERATION table to COM as a SAF object by wrapping an inner ISAFObject obtained
' from the connection and forwarding nearly every ISAFObject member to it. Setting SAFConnect must
' come first: on the first assignment it creates the inner object, makes this wrapper its Parent,
' hands it the connection and runs InitFields, which defines the columns, the lookup and member
' links and the base query. Until then mData is Nothing, so any other member fails with a null
' reference. The wrapper adds its own behaviour in a few places: Execute builds default
' parameters, the Field setter routes dotted names to linked objects, IsValid keeps the last error
' text, and the Attributes getter answers index, relation, error and two flag requests itself.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ComDefaultInterface(ISAFObject), COM clients created through
''' the ProgId see only the ISAFObject members. The Private implementing members below can be
''' reached from .NET only through an ISAFObject reference.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ProgId("MROperation_NET.MROperation"), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> _
Public Class MROperation
    Implements ISAFObject

    ''' <summary>
    ''' Set by the SAFConnect setter and replaced on every assignment. Execute and SAF_INDEXES use
    ''' it to create new parameter lists, while mData keeps the connection it was given when it was
    ''' created.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Does the actual record work. It is created once, on the first SAFConnect assignment, and
    ''' never replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Only stored and returned by the Parent property; it is not passed to mData, whose Parent is
    ''' this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' When the caller passes no params, a fresh list is created from the connection's parent.
    ''' Because params is ByRef, the caller's variable then holds that new list; a supplied list is
    ''' forwarded untouched.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is used only when params was Nothing, and 0 writes no ID entry. For example,
            ' Execute(name, , 42) sends a new list with ID 42, while Execute(name, p, 42) sends p
            ' unchanged and ignores the 42.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", 1) = pID
            End If
        End If

        ' The result and any failure come straight from the inner object; the wrapper does not
        ' inspect them.
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the whole column and link layout on mData.Fields and then sets the base query. It is
    ''' called once from the SAFConnect setter, after mData has its connection, because newField and
    ''' Add run on the inner object's field collection.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first makes the layout exactly the list below, whatever fields the newly
            ' created inner object started with.
            .Clear()
            Dim f As ISAFField
            ' Every field follows one pattern: newField makes a blank field, its properties are
            ' set, then Add appends it. Since f is reused, each Add must come before the next
            ' newField.
            f = .newField
            With f
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeProtected) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                ' ID is the only field with a primary index and the only one marked Protected;
                ' SAF_INDEXES reports it as both the clustered and the primary index.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                ' Unlike the business columns that follow, SYS_FLAGS is internal and carries no
                ' Updatable flag.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SETUPDURATIONSTR"
                .FType = SAFDataType.SAFText
                .Size = 127
                ' Three text columns of size 127 (SETUPDURATIONSTR, NAME and DURATIONSTR) are both
                ' Calculable and Updatable. The only other text column, EXDOCTYPE, has size 1 and
                ' is not Calculable.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCalculable) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SETUPDURATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "SAFETYLEADTIME"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "OPNO"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "NEXTOPNO"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "NAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCalculable) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "LOSSPERCENTAGE"
                ' LOSSPERCENTAGE is the only double-precision column; every other numeric business
                ' column is SAFLong.
                .FType = SAFDataType.SAFDouble
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "LEADTIME"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "EXDOCTYPE"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DURATIONSTR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCalculable) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DURATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "DESCRIPTION"
                ' DESCRIPTION is a memo and is defined with no Size, unlike the SAFText columns.
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "CAPACITY"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeUpdatable) = True
            End With
            .Add(f)

            ' The key fields are internal and persistent. Five of them carry a lookup index that
            ' SAF_INDEXES reports by name.
            f = .newField
            With f
                .Name = "IDMRROUTE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField
            With f
                ' IDDRSTORE, IDGRUNIT and IDSETUPUNIT are the three key fields left without an
                ' index, so SAF_INDEXES has no entry for them.
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDFROMROUTE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDMRWORKCENTRE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDSETUPUNIT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "IDMRWORKCENTREOP"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeInternal) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributePersistent) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "MRROUTE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRROUTE"
                ' Lookup link: the linked MRROUTE row is the one whose ID equals this record's
                ' IDMRROUTE.
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                ' Name is the column searched in the linked object and Value is the local field
                ' whose value fills the <?> in LinkQuery. With IDMRROUTE = 17, for example, the
                ' lookup asks MRROUTE for ID=17.
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRROUTE"
                End With
            End With
            .Add(f)

            f = .newField
            With f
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
            .Add(f)

            f = .newField
            With f
                .Name = "FROMROUTE"
                .FType = SAFDataType.SAFLink
                ' FROMROUTE targets the same MRROUTE object as the MRROUTE field but is keyed by
                ' IDFROMROUTE, so one record can point at two different route rows.
                .LinkObject = "MRROUTE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDFROMROUTE"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "MRWORKCENTRE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTRE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRWORKCENTRE"
                End With
            End With
            .Add(f)

            f = .newField
            With f
                .Name = "MRBOMROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRBOMROW"
                ' Member link: this field points the other way. It selects MRBOMROW rows whose
                ' IDMROPERATION equals this record's ID.
                .LinkAttributes = LinkAttributeEnum.LinkMembers
                .LinkQuery = "IDMROPERATION=<?>"
                ' Name and Value swap roles compared with the lookups: Name is the foreign key in
                ' MRBOMROW and Value is this record's ID. An operation with ID 5 therefore selects
                ' the MRBOMROW rows with IDMROPERATION=5.
                With .LinkProperty
                    .Name = "IDMROPERATION"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField
            With f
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
            .Add(f)

            f = .newField
            With f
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
            .Add(f)

            f = .newField
            With f
                .Name = "SETUPUNIT"
                .FType = SAFDataType.SAFLink
                ' SETUPUNIT and GRUNIT both target GRUNIT and differ only in their local key
                ' fields, IDSETUPUNIT and IDGRUNIT.
                .LinkObject = "GRUNIT"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSETUPUNIT"
                End With
            End With
            .Add(f)

            f = .newField
            With f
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
            .Add(f)
        End With

        ' The base query is set only after every field exists; assigning Query through the
        ' property later replaces it.
        mData.Query = "SELECT * FROM MROPERATION"
    End Sub

    ' proprieta' e funzioni esposti per questo oggetto
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The same name is used as the prefix of the index names in SAF_INDEXES.
            Return "MROperation"
        End Get
    End Property

    ''' <summary>
    ''' Init and the members below it that only forward to mData return the inner object's results
    ''' unchanged. All of them need SAFConnect to have been set first.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' No error text is kept from AddNew, Update, CancelUpdate or Delete. Only IsValid copies
    ''' mData's SAFErrorDescription into the value this wrapper reports.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' off and start are forwarded as given. The wrapper keeps no cursor of its own, so BOF, EOF,
    ''' Bookmark and Count all reflect mData's position.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults are forwarded explicitly, so a COM caller that omits them gets memberQuery
    ''' True, deep False and localQuery False, not the inner object's own defaults.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' SAF_INDEXES is built from fixed names in the Attributes getter rather than from
    ''' mData.Fields, so it keeps reporting the same five indexes after a structure change.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Object references other than strings are passed by reference assignment. Strings and plain
    ''' values go through the Field setter. A dotted name holding an object value takes the first branch,
    ''' not the linked path.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Set(ByVal value As Object)
            ' IsReference is also True for String values, so strings are excluded here explicitly
            ' and reach the name-based branches below.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then ' chiamata a metodo di oggetto linkato 
                ' SAF_FORCE_LINK is set on the inner object before the linked field is read, and
                ' nothing here resets it, so it stays True for later calls.
                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                ' Only the first dot splits the name. For GRARTICLE.CODE, pos is 10, so the link
                ' field is GRARTICLE and CODE is set on the object it returns; for A.B.C, the
                ' remainder B.C is passed whole to the linked object.
                Dim pos As Integer = InStr(1, pIndex, ".")
                ' The link field's value is used as an ISAFObject; if it yields Nothing, the
                ' assignment on the next line fails with a null reference.
                Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                objLink.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.Field(pIndex) = value
            End If
        End Set
        Get
            ' The getter does no dot splitting: the full name, dotted or not, goes straight to
            ' mData.Field.
            Return mData.Field(pIndex)
        End Get
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Set(ByVal value As String)
            mData.Order = value
        End Set
        Get
            Return mData.Order
        End Get
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Set(ByVal value As String)
            mData.Filter = value
        End Set
        Get
            Return mData.Filter
        End Get
    End Property

    ''' <summary>
    ''' Assigning Query replaces the SELECT set by InitFields. Order and Filter are likewise stored
    ''' only on mData.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Set(ByVal value As String)
            mData.Query = value
        End Set
        Get
            Return mData.Query
        End Get
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' mErrorDescription is written only when validation fails. After a later success,
    ''' SAFErrorDescription still returns the last failure's text. Before any failure it holds "".
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret_val As Boolean = mData.IsValid
            ' Every path returns the same value as mData.IsValid, because the EOF branch is
            ' reached only when that value is already True. The failure branch is the only one
            ' that changes state.
            If ret_val = False Then
                ' The text is copied at the moment of failure. Reading SAFErrorDescription through
                ' this wrapper returns this copy, never mData's current value.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
            ElseIf mData.EOF Then
                Return True
            End If
            Return ret_val
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
        Get
            Return mData.Bookmark
        End Get
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Set(ByVal value As Object)
            ' Same split as Field: non-string object references are assigned by reference,
            ' everything else through the Attributes setter.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
        Get
            ' Five attributes are answered here without consulting mData; every other index falls
            ' through to mData.Attributes.
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' A new list is built on each read. Each secondary index is named I_ + SAFType
                    ' + _ + field name and holds its one column under Field_1; for example,
                    ' I_MROperation_IDGRARTICLE covers IDGRARTICLE.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_MROperation_IDMRROUTE", "Field_1") = "IDMRROUTE"
                    SAFServFunctions.ParamsValue(params, "I_MROperation_IDFROMROUTE", "Field_1") = "IDFROMROUTE"
                    SAFServFunctions.ParamsValue(params, "I_MROperation_IDMRWORKCENTRE", "Field_1") = "IDMRWORKCENTRE"
                    SAFServFunctions.ParamsValue(params, "I_MROperation_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_MROperation_IDMRWORKCENTREOP", "Field_1") = "IDMRWORKCENTREOP"
                    Return params
                Case ISAFObjectAttributeEnum.SAFRelations
                    ' Upper bounds of 2 give a 3-by-3 array with one row per related object: its
                    ' name in column 0, the field IDMROPERATION in column 1 and True in column 2.
                    Dim relations(2, 2) As Object
                    relations(0, 0) = "MOFillOrder"
                    relations(0, 1) = "IDMROPERATION"
                    relations(0, 2) = True
                    relations(1, 0) = "MOOperation"
                    relations(1, 1) = "IDMROPERATION"
                    relations(1, 2) = True
                    relations(2, 0) = "MRBOMRow"
                    relations(2, 1) = "IDMROPERATION"
                    relations(2, 2) = True
                    Return relations

                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' These two flags always read False here, even after a value is stored through the
                ' setter, which still forwards it to mData.
                Case ISAFObjectAttributeEnum.SAFOAREJECTINDEX
                    Return False
                Case ISAFObjectAttributeEnum.SAFOADEFERREDUPDATE
                    Return False
            End Select

            Return mData.Attributes(index)
        End Get
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
        Get
            Return mData.Tag
        End Get
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' mSAFConnect is overwritten on every assignment, but the inner object is created and
            ' initialised only on the first. After a later assignment, Execute and SAF_INDEXES use
            ' the new connection while mData keeps the one it was given here.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are set on the new inner object before InitFields, so the
                ' fields are created on an object already tied to this wrapper and its connection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If

        End Set
        Get
            Return mSAFConnect
        End Get
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
        Get
            Return mParent
        End Get
    End Property

End Class
