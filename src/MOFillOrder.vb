Option Compare Text
Option Explicit On
Option Strict On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices


''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only
''' ISAFObject. The private members below are reachable only through it, and the public functions
''' only from .NET callers or through Execute.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("MOFillOrder_NET.MOFillOrder"), ComDefaultInterface(GetType(ISAFObject))> Public Class MOFillOrder
    Implements ISAFObject

    '
    '	MODULE:         MOFillOrder
    '	DESCRIPTION:    The fill order structure
    '
    ' ********************************************************************************************************

    '******************************************************************************
    ' Variable Declarations
    '******************************************************************************
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The host engine object that all record work is delegated to. It is Nothing until SAFConnect
    ''' is assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""

    '******************************************************************************
    ' Functions - Subs
    '******************************************************************************
    ''' <summary>
    ''' Purpose: This function is used to update the table's structure
    ''' </summary>
    Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        Dim lastStrucChange As Date

        ' CInt rounds the stored value to a whole day before conversion, so any time-of-day part
        ' of the option is lost.
        lastStrucChange = Date.FromOADate(CInt(mSAFConnect.GetOption(IDOpt:=0, Section:="Database", Entry:="LastStrucChange", _
                DefVal:=0, NoDefaultInit:=False)))
        ' The structure change date read above must lie strictly between the two bounds. An option
        ' value of 0, the default, converts to a date below the lower bound, so a database with no
        ' recorded change never has its table dropped. The lowest value that passes is 3, because
        ' FromOADate(2) is exactly the lower bound and the test is strict.
        If lastStrucChange > #1/1/1900# And lastStrucChange < #7/10/2012# Then
            ' Option Compare Text makes this comparison case-insensitive, so "update_table" also
            ' triggers the drop.
            If CStr(ParamsValue(pParams, "Action")) = "Update_Table" Then
                If ExistsTable(mSAFConnect, "MOFillOrder") Then
                    ' This drops the table together with every row in it. The SQL repeats the
                    ' existence test, so the statement does not fail if the table vanishes after
                    ' ExistsTable returned. It runs before the forward below, so the host engine's
                    ' structure update finds the table already gone.
                    mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'MOFillOrder', N'U') IS NOT NULL DROP TABLE MOFillOrder", SQLExecuteEnum.sqlExecuteNoRecords)
                End If
            End If
        End If
        ' The host engine's structure update is forwarded on every call, whether or not a drop
        ' happened. Its return value is discarded.
        mData.Execute("UpdateTableStruc", pParams)

        ' Callers always receive Nothing.
        Return Nothing
    End Function

    Private Function NewDatabaseTable(ByVal pParams As ISAFParams) As ISAFObject
        Return mSAFConnect.Parent.CreateObject(cstSAFType_DATABASETABLE, pParams)
    End Function

    ''' <remarks>ClearUp is called in the SAFConnect Runtimestarts() function of each 
    ''' dll file, that is before client begins modifying tables' structure.</remarks>
    Function ClearUp(ByRef pParams As ISAFParams) As Object
    End Function

    ''' <summary>
    ''' pID is applied only when no params were passed. A caller that supplies params gets no ID
    ''' added, and a pID of 0 adds none. Because params is ByRef, a params object created here is
    ''' handed back to the caller.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' If default parameters are used, we should create the ISAFParams object
        If params Is Nothing Then
            ' Initialize ISAFParams object
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' If a default ID is given
                ' Set the input parameter for the ID field
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Option Compare Text makes the name match case-insensitive. Only UpdateTableStruc is
        ' intercepted; every other name, ClearUp included, goes to mData.
        Select Case name
            'Add here the names of the function (i.e. NEW, NEWDOCUMENT)
            'which you want to be available by the end-user
            Case "UpdateTableStruc"
                ' UpdateTableStruc itself forwards "UpdateTableStruc" to mData. If this case also
                ' forwarded, the engine's update would run twice.
                Return UpdateTableStruc(params)
            Case Else
                'Execute a built-in ISAFObject Function (i.e. MOVE, UPDATE etc)
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the record layout once, when the engine object is first created. Clear runs first, so
    ''' a rebuild never duplicates fields. Each link field in the region below names its local ID
    ''' column in LinkProperty.Value, so renaming an ID column requires the matching link to change
    ''' too.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As ISAFField, fields As ISAFFields

        fields = mData.Fields
        Call fields.Clear()

        newField = fields.newField
        With newField
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faKey) = True
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            ' ID is the hidden key that the Clustered and Primary entries of the index list refer to.
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SPECIFIC"
            .FType = SAFDataType.SAFBoolean
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SHIFT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SETUPDURATIONSTR"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.faRepositoryHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SETUPDURATION"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SAFETYLEADTIME"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "QUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "OPNO"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "NEXTOPNO"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "NAME"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.faRepositoryHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "LOSSPERCENTAGE"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "LEADTIME"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "FIXQUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EXPECTEDEND"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EXPECTEDBEGIN"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DURATIONSTR"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.faRepositoryHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DURATION"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DESCRIPTION2"
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.faClientScr) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDWORKER"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            ' Only ID columns marked SAFNormalIndex get a named index in SAF_INDEXES. IDSAFUSER,
            ' IDPRODSTORE, IDDRSTORE, IDGRUNIT and IDSETUPUNIT have none.
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDPRODSTORE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDMRBOMROW"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDPRODARTICLE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDMROPERATION"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDMRWORKCENTRE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDMRWORKCENTREOP"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRUNIT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSETUPUNIT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSDORDERROW"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.faHidden) = True
            .Attributes(ISAFFieldAttributeEnum.faTrackChangesHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(newField)

#Region " Field Links "
        ' Each link is a lookup that matches the linked object's ID against the local column named
        ' in LinkProperty.Value.
        newField = fields.newField
        With newField
            .Name = "SAFUSER"
            .FType = SAFDataType.SAFLink
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "WORKER"
            .FType = SAFDataType.SAFLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            ' PRODSTORE and DRSTORE both link to DRSTORE. Likewise GRARTICLE and PRODARTICLE share
            ' GRARTICLE, and GRUNIT and SETUPUNIT share GRUNIT, so LinkObject is not derived from
            ' the field name.
            .Name = "PRODSTORE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPRODSTORE"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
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
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "MRBOMROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRBOMROW"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMRBOMROW"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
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
        fields.Add(newField)


        newField = fields.newField
        With newField
            .Name = "PRODARTICLE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPRODARTICLE"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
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
        fields.Add(newField)

        newField = fields.newField
        With newField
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
        fields.Add(newField)

        newField = fields.newField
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
        fields.Add(newField)

        newField = fields.newField
        With newField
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
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SETUPUNIT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRUNIT"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSETUPUNIT"
            End With
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SDORDERROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "SDORDERROW"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSDORDERROW"
            End With
        End With
        fields.Add(newField)
#End Region
        ' The query is set only after all fields exist.
        mData.Query = "SELECT * FROM MOFILLORDER"
    End Sub

#Region " ISAFObject Implementation "
    ''' <summary>
    ''' The same name spells the table in the SQL and in the index filter names.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "MOFillOrder"
        End Get
    End Property

    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Return mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal NewFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(NewFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty()
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields()
        End Get
    End Property

    Private Property Item(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get

        Set(ByVal Value As Object)
            ' Non-string object references go through reference assignment. Strings and other
            ' values take one of the two value paths below, so a dotted name that carries an
            ' object reference is set directly on mData and is not split.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' This attribute is set on mData before the link field is read and is left set
                ' afterwards.
                mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                ' The name is split at its first dot. For "WORKER.NAME", pos is 7, the link
                ' field is "WORKER" (Left 6) and the target is "NAME" (Mid from 8). For "A.B.C",
                ' the remainder "B.C" is passed on to the linked object.
                Dim pos As Integer = InStr(1, pIndex, ".")
                ' The prefix must name an Object link field. A plain field fails the cast, and an
                ' empty link leaves objLink as Nothing.
                Dim objLink As ISAFObject = CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                objLink.Field(Mid(pIndex, pos + 1)) = Value
            Else
                mData.Field(pIndex) = Value
                Exit Property
            End If
        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order()
        End Get
        Set(ByVal Value As String)
            mData.Order() = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter()
        End Get
        Set(ByVal Value As String)
            mData.Filter() = Value
        End Set

    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query()
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            'Next line should find out if the record is valid.
            Dim result As Boolean = mData.IsValid

            If result = False Then
                ' The engine's error text is copied so that SAFErrorDescription can report it. A
                ' later valid check does not clear it, so the text holds the last failure.
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If

            ' result is already True at this point, so both branches return True.
            If mData.EOF() Then
                Return True
            Else
                Return result
            End If
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                ' A fresh params object is built on every read. Both Clustered and Primary use ID.
                ' Each index name is I_MOFillOrder_ followed by its column, and the columns listed
                ' match those declared with SAFNormalIndex in InitFields, so the two lists must change
                ' together.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_INDEXES
                    'Return the custom validation template filters (if any)
                    'Each filter must be defined as a SAFParams item
                    Dim params As ISAFParams

                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_MOFillOrder_IDWORKER", "Field_1") = "IDWORKER"
                    ParamsValue(params, "I_MOFillOrder_IDMRBOMROW", "Field_1") = "IDMRBOMROW"
                    ParamsValue(params, "I_MOFillOrder_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(params, "I_MOFillOrder_IDPRODARTICLE", "Field_1") = "IDPRODARTICLE"
                    ParamsValue(params, "I_MOFillOrder_IDMROPERATION", "Field_1") = "IDMROPERATION"
                    ParamsValue(params, "I_MOFillOrder_IDMRWORKCENTRE", "Field_1") = "IDMRWORKCENTRE"
                    ParamsValue(params, "I_MOFillOrder_IDMRWORKCENTREOP", "Field_1") = "IDMRWORKCENTREOP"
                    ParamsValue(params, "I_MOFillOrder_IDSDORDERROW", "Field_1") = "IDSDORDERROW"
                    Return params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' These two attributes report what mData holds.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOIsDirty
                    Return mData.Attributes(index)
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOIsNew
                    Return mData.Attributes(index)
                ' This is a fixed value and is not read from mData.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.oaDate
                    Return 1069
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object references are assigned by reference, and
            ' strings and values go through the Attributes setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag()
        End Get
        Set(ByVal Value As Object)
            mData.Tag() = Value
        End Set
    End Property

    ''' <summary>
    ''' This must be assigned before any other member is used, because every other member
    ''' dereferences mData, which stays Nothing until then. The engine object is created only on the
    ''' first assignment. A later assignment replaces mSAFConnect here but leaves mData on the
    ''' connection it was given first.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are set on mData before InitFields, which reads
                ' mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only. mData's own parent is always this wrapper, not this value.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region
End Class
