' Wraps a generic inner SAF object (mData) behind a COM-visible ISAFObject so that it describes
' work-centre operation records, and passes almost every member straight through to that inner
' object. The first assignment to SAFConnect creates mData from the connection and runs
' InitFields, which defines the field layout and base query; every other member dereferences
' mData, so SAFConnect must be set before anything else is used. The wrapper adds its own
' behaviour in a few places: IsValid checks that Code is filled, Update fills DXCode, TS and
' SYS_FLAGS before saving, and Attributes answers the index, relation, error and register-flag
' queries itself. Option Compare Text makes the string comparisons and InStr calls in this file
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

'$Date:: 18/08/12 12:11  $
'$Revision:: 3                  $

<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("MRWorkCentreOp_NET.MRWorkCentreOp")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class MRWorkCentreOp
    Implements  Mellaria.SAF.SAFTypeLibNET.ISAFObject
 ''' <summary>
 ''' Connection assigned through the SAFConnect property; it supplies the inner object,
 ''' translations, new params objects and user options.
 ''' </summary>
 Private    mSAFConnect as Mellaria.SAF.SAFTypeLibNET.ISAFConnect
 ''' <summary>
 ''' Inner object that holds the fields and records; stays Nothing until SAFConnect is first set.
 ''' </summary>
 Private    mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
 ''' <summary>
 ''' Parent reported by the Parent property; only stored here and never handed to mData, whose own
 ''' Parent is this wrapper.
 ''' </summary>
 Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
 ''' <summary>
 ''' This holds the last message from IsValid, and callers read it through the SAFErrorDescription
 ''' attribute.
 ''' </summary>
 Private mErrorDescription As String = ""

#Region " ISAFObject implementation "

    ''' <summary>
    ''' The inner object's own validation runs first; the Code check is made only when a current
    ''' record exists (not EOF).
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Copies the inner object's message so that reading SAFErrorDescription on this
                ' wrapper returns it.
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            ElseIf Not mData.EOF Then

                ' OrElse short-circuits, so CStr is never applied to DBNull; both DBNull and an
                ' empty string count as missing.
                If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                    ' The message joins the translated field name and the translated error text
                    ' without adding a separator.
                    mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                    Return False
                End If

            End If

            ' Reached when the inner check passes and either the cursor is at EOF or Code has a
            ' value.
            ISAFObject_IsValid = True
        End Get
    End Property

   ''' <summary>
   ''' Builds a params object only when the caller passes none; because params is ByRef, that new
   ''' object is handed back to the caller. pID is read only in that case and is ignored when the
   ''' caller supplies params.
   ''' </summary>
   Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer is tested as a Boolean, so any nonzero pID, negative ones included, is
            ' stored, while the default 0 adds no ID entry.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' The third argument to the inner Execute is always 0, whatever pID was.
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the inner field list from scratch; the order of the Add calls sets the field order.
    ''' The only shown caller is the SAFConnect setter, once, when mData is created.
    ''' </summary>
    Private Sub InitFields()
    Dim mField As  SAFTypeLibNET.ISAFField
    Dim    mFields as SAFTypeLibNET.ISAFFields


        ' Set up the Fields for this object
        mFields = mData.Fields
        ' Clearing first means any fields the inner object already had are dropped rather than
        ' merged.
        mFields.Clear()

        With mFields


            ' ID is the primary index; the MRWORKCENTRETIME link below maps its IDMRWORKCENTREOP
            ' onto this field.
            mField = .newField()
            With mField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeReadOnly) = True
                .Attributes(isafFieldAttributeHidden) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex

            End With
            .Add(mField)


            ' Update clears bit 256 of this value on every save.
            mField = .newField()
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(isafFieldAttributeHidden) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                ' Update overwrites this with the current time on every save.
                .Name = "TS"
                .FType = SAFDataType.SAFDate
                .Attributes(isafFieldAttributeHidden) = True

            End With
            .Add(mField)


            ' SETUPDURATIONSTR, NAME, DXCODE, DURATIONSTR and CODE all carry
            ' isafFieldAttributeDoNotSave.
            mField = .newField()
            With mField
                .Name = "SETUPDURATIONSTR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(isafFieldAttributeDoNotSave) = True
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "SETUPDURATION"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "SAFETYLEADTIME"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "OPERATORS"
                .FType = SAFDataType.SAFDouble
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "NAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(isafFieldAttributeDoNotSave) = True
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "LOSSPERCENTAGE"
                .FType = SAFDataType.SAFDouble
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "LEADTIME"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "FORMULA"
                .FType = SAFDataType.SAFMemo
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            ' The unique index declared here is also reported in SAF_INDEXES as
            ' U_MRWorkCentreOp_DXCODE, so the two must be changed together; Update fills this
            ' field when it is empty.
            mField = .newField()
            With mField
                .Name = "DXCODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(isafFieldAttributeDoNotSave) = True
                .Attributes(isafFieldAttributeDoNotTranslate) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "DURATIONSTR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(isafFieldAttributeDoNotSave) = True
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "DURATION"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFMemo
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            ' Unique index matching U_MRWorkCentreOp_CODE in SAF_INDEXES; IsValid rejects a record
            ' whose Code is empty.
            mField = .newField()
            With mField
                .Name = "CODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(isafFieldAttributeDoNotSave) = True
                .Attributes(isafFieldAttributeDoNotTranslate) = True
                .IndexType = IndexTypeEnum.SAFUniqueIndex

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "CAPACITY"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeDoNotTranslate) = True

            End With
            .Add(mField)


            ' Normal index matching I_MRWorkCentreOp_IDMRWORKCENTRE in SAF_INDEXES; the
            ' MRWORKCENTRE link reads its ID from this field.
            mField = .newField()
            With mField
                .Name = "IDMRWORKCENTRE"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeHidden) = True
                .Attributes(isafFieldAttributeKey) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex

            End With
            .Add(mField)


            ' Key field feeding the GRUNIT lookup link.
            mField = .newField()
            With mField
                .Name = "IDGRUNIT"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeHidden) = True
                .Attributes(isafFieldAttributeKey) = True

            End With
            .Add(mField)


            ' Key field feeding the SETUPUNIT lookup link.
            mField = .newField()
            With mField
                .Name = "IDSETUPUNIT"
                .FType = SAFDataType.SAFLong
                .Attributes(isafFieldAttributeHidden) = True
                .Attributes(isafFieldAttributeKey) = True

            End With
            .Add(mField)


            ' Lookup link whose LinkProperty pairs the linked object's ID with this record's
            ' IDMRWORKCENTRE, filling the <?> in LinkQuery.
            mField = .newField()
            With mField
                .Name = "MRWORKCENTRE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTRE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRWORKCENTRE"

                End With

            End With
            .Add(mField)


            ' Works in the opposite direction to the lookups: the linked rows' IDMRWORKCENTREOP is
            ' paired with this record's ID. The clustered, members and owned flags are combined
            ' with Or, and the same object appears as the first row of SAFRelations.
            mField = .newField()
            With mField
                .Name = "MRWORKCENTRETIME"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTRETIME"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkClustered Or SAFTypeLibNET.LinkAttributeEnum.LinkMembers Or SAFTypeLibNET.LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMRWORKCENTREOP=<?>"
                With .LinkProperty
                    .Name = "IDMRWORKCENTREOP"
                    .Value = "ID"

                End With

            End With
            .Add(mField)


            mField = .newField()
            With mField
                .Name = "GRUNIT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRUNIT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRUNIT"

                End With

            End With
            .Add(mField)


            ' Targets the same GRUNIT object as the GRUNIT link; the two are told apart only by
            ' the key field they read, IDGRUNIT or IDSETUPUNIT.
            mField = .newField()
            With mField
                .Name = "SETUPUNIT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRUNIT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSETUPUNIT"

                End With

            End With
            .Add(mField)


        End With
        ' Base query set after the fields exist; the Query property can replace it later.
        mData.Query = "SELECT * FROM MRWORKCENTREOP"
    End Sub

    ''' <summary>
    ''' Constant type name, matching the class part of the ProgId and the prefixes of the index
    ''' names in SAF_INDEXES.
    ''' </summary>
    ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "MRWorkCentreOp"
        End Get
    End Property

    ''' <summary>
    ''' Delegates directly; the field layout has already been set up by the SAFConnect setter.
    ''' </summary>
    Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return    mData.Init
    End Function

    Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' All field adjustments happen before mData.Update, so they are written in the same save.
    ''' </summary>
    Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' DXCode default value
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            ' When DXCode is DBNull or empty, a value is generated by SAFServFunctions.GetDXCode
            ' from the inner object.
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        Else
            ' If the GDocument option "UpdateRegisterXML" is checked, then update the
            ' DXCode every time a document is modified,
            If mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
                ' With the option on, an existing DXCode is replaced by Code on every save.
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If


        ' Local time stamp, applied on first insert and on every later update.
        mData.Field("TS") = Now   
        ' x And (x Xor 256) clears only bit 256: for 257, 257 Xor 256 = 1 and 257 And 1 = 1; for
        ' 3, 3 Xor 256 = 259 and 3 And 259 = 3, so the value is unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256) 'TCK#0807-0018
        Return mData.Update
    End Function

    ''' <summary>
    ''' The navigation and edit members from here on pass their arguments to the inner object
    ''' unchanged and return its result.
    ''' </summary>
    Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' The offset and optional start bookmark are forwarded as given.
    ''' </summary>
    Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags are forwarded, keeping the same defaults as this signature.
    ''' </summary>
    Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The row count, start, field list and bookmark flag are forwarded; the default -1 is passed
    ''' through unchanged.
    ''' </summary>
    Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property


    ''' <summary>
    ''' The getter passes the name through unsplit, while the setter resolves a dotted name through
    ''' a linked object.
    ''' </summary>
    Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned directly, even when the name
            ' contains a dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' Splits at the first dot only: for "GRUNIT.CODE", pos = 7, so Left gives "GRUNIT"
                ' and Mid gives "CODE", and any further dots stay in the part passed to the linked
                ' object.
                If InStr(1, pIndex, ".") > 0 Then
                    ' SAF_FORCE_LINK is set on the inner object before the link field is read.
                    mData.Attributes(SAF_FORCE_LINK) = True
                    Dim pos As Int32 = InStr(1, pIndex, ".")
                    Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    objLink.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark()
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark() = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers the index, relation, error and flag queries itself and delegates every
    ''' other index to the inner object.
    ''' </summary>
    Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Primary fields for searching
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim params As ISAFParams
                    ' A new params object is built on every call; its entries mirror the IndexType
                    ' settings made in InitFields.
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_MRWorkCentreOp_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_MRWorkCentreOp_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_MRWorkCentreOp_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_MRWorkCentreOp_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(params, "I_MRWorkCentreOp_IDMRWORKCENTRE", "Field_1") = "IDMRWORKCENTRE"
                    Return params

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFRelations
                    ' Foreign members, object name and foreign key name
                    Dim relations(,) As Object
                    ' Upper bounds in VB are inclusive, so this gives 4 rows of 3 columns: object
                    ' name, foreign key field, and a Boolean.
                    ReDim relations(3, 2)

                    ' Only MRWorkCentreTime has False in the third column, and it is also the
                    ' owned link defined in InitFields.
                    relations(0, 0) = "MRWorkCentreTime" : relations(0, 1) = "IDMRWORKCENTREOP" : relations(0, 2) = False
                    relations(1, 0) = "MOFillOrder" : relations(1, 1) = "IDMRWORKCENTREOP" : relations(1, 2) = True
                    relations(2, 0) = "MOOperation" : relations(2, 1) = "IDMRWORKCENTREOP" : relations(2, 2) = True
                    relations(3, 0) = "MROperation" : relations(3, 1) = "IDMRWORKCENTREOP" : relations(3, 2) = True

                    Return relations
                    'TCK#0907-0019 
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns the message left by the last failing IsValid call.
                    Return mErrorDescription
                    '-------------
                Case SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.isafObjectAttributeAlwaysSeparate
                    Return False


                Case SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.isafObjectAttributePartialObject
                    Return False


                Case SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.isafObjectRegisterFlags
                    ' The register flags are combined with Or and returned as an Integer.
                    Return CInt(SAF.SAFTypeLibNET.SAFRegisterFlagsEnum.safregAudit Or SAF.SAFTypeLibNET.SAFRegisterFlagsEnum.safregID Or SAF.SAFTypeLibNET.SAFRegisterFlagsEnum.safregDeepDescription Or SAF.SAFTypeLibNET.SAFRegisterFlagsEnum.safregComposition Or SAF.SAFTypeLibNET.SAFRegisterFlagsEnum.safregDXCode)


                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Every set goes to the inner object, including indexes the getter answers itself, so
            ' setting SAFErrorDescription does not change what the getter returns.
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
    Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    ''' <summary>
    ''' Only the first assignment creates and initialises the inner object; later assignments
    ''' replace mSAFConnect, but mData keeps the connection it was given at creation.
    ''' </summary>
    Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return    mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The connection supplies the generic implementation that all the delegating
                ' members rely on.
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object reports this wrapper as its parent; the Parent property of this
                ' wrapper is kept separately in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Runs after mData is created and given its parent and connection, so InitFields
                ' can use it.
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores and returns the value only; nothing else in this class reads mParent.
    ''' </summary>
    Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

#End Region


End Class
