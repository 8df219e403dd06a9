' Stand-in for the SAF framework's type library (Mellaria.SAF.SAFTypeLibNET): the interfaces,
' classes and enums that the Manufacturing module's objects use, written from their callers.
' The enums are in SAFEnums.vb.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Module SAFConstants
        ' The type name under which the server makes a plain database table object.
        Public Const cstSAFType_DATABASETABLE As String = "SAFDatabaseTable"
    End Module

    Public Interface ISAFObject
        ReadOnly Property IsValid() As Boolean
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        ReadOnly Property SAFType() As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count() As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty() As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields() As ISAFFields
        Default Property Field(ByVal pIndex As String) As Object
        Property Order() As String
        Property Filter() As String
        Property Query() As String
        ReadOnly Property BOF() As Boolean
        ReadOnly Property EOF() As Boolean
        Property Bookmark() As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag() As Object
        Property SAFConnect() As ISAFConnect
        Property Parent() As ISAFObject
    End Interface

    Public Interface ISAFServer
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal key As String, Optional ByVal fromLanguage As SAFLanguageEnum = 0, Optional ByVal toLanguage As SAFLanguageEnum = 0) As String
        Function InitObject(ByVal source As String, Optional ByVal params As Object = Nothing, Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal rsType As SAFRecordSetType = 0) As ISAFObject
        Function CreateObject(ByVal safType As String, Optional ByVal params As ISAFParams = Nothing) As ISAFObject
        Property Attributes(ByVal index As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFConnect
        Function GetISAFObjectImpl() As ISAFObject
        ReadOnly Property Parent() As ISAFServer
        Function ExecuteSQL(ByVal sql As String, Optional ByVal mode As SQLExecuteEnum = 0) As Object
        Function GetOption(ByVal IDOpt As Integer, ByVal Section As String, ByVal Entry As String, Optional ByVal DefVal As Object = Nothing, Optional ByVal NoDefaultInit As Boolean = False) As Object
        Function GetUserOption(Optional ByVal IDUser As Integer = 0, Optional ByVal Section As String = "", Optional ByVal Entry As String = "", Optional ByVal DefVal As Object = Nothing, Optional ByVal NoDefaultInit As Boolean = False) As Object
        ReadOnly Property UserID() As Integer
        Sub BeginTrans(Optional ByVal transType As SAFTransactionType = 0)
        Sub CommitTrans(Optional ByVal all As Boolean = False)
        Sub Rollback()
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object
        ReadOnly Property DBType() As DBTypeEnum
        Function GetAudit(ByVal IDUser As Integer, ByVal Section As String, ByVal Entry As String, ByVal DefVal As Integer, ByVal mask As Integer) As Integer
        Sub WriteLog(ByVal action As LogActionEnum, ByVal safType As String, ByVal id As Integer, ByVal text As String)
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
    End Interface

    Public Interface ISAFCallback
        Sub Notify(ByVal id As Integer, ByVal what As enuSAFNotifies, Optional ByVal text As String = "", Optional ByVal steps As Integer = 0)
        Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As MsgBoxStyle) As MsgBoxResult
    End Interface

    ''' <summary>A name and a value: a link field's LinkProperty names the field that fills its query.</summary>
    Public Class ISAFProperty
        Public Property Name As String = ""
        Public Property Value As Object = ""
    End Class

    ''' <summary>One field of a record layout.</summary>
    Public Class ISAFField
        Private ReadOnly mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Object)
        Public Property Name As String = ""
        Public Property FType As SAFDataType
        Public Property Size As Integer
        Public Property IndexType As IndexTypeEnum
        Public Property LinkObject As String = ""
        Public Property LinkAttributes As LinkAttributeEnum
        Public Property LinkQuery As String = ""
        Public ReadOnly Property LinkProperty As New ISAFProperty
        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object
            Get
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, False)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property
        ''' <summary>A field with a LinkObject is a link to other records, not a column.</summary>
        Public ReadOnly Property IsLink As Boolean
            Get
                Return LinkObject <> ""
            End Get
        End Property
    End Class

    ''' <summary>The field list of a record layout, in the order the fields were added.</summary>
    Public Class ISAFFields
        Inherits List(Of ISAFField)
        Public Function newField() As ISAFField
            Return New ISAFField
        End Function
        Public Overloads Sub Add(ByVal field As ISAFField)
            MyBase.Add(field)
        End Sub
        Public Function ByName(ByVal name As String) As ISAFField
            Return Me.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
