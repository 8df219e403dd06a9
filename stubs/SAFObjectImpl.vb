' Stand-in for the SAF framework's record engine (what ISAFConnect.GetISAFObjectImpl returns): the
' object every class of the module hands its records to. It reads the rows of its query into
' memory, keeps one pending edit, writes it to the SQLite database on Update, follows the class's
' relation list on Delete, resolves link fields and makes the class's table.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.Server

    Public Class SAFObjectImpl
        Implements ISAFObject

        Private ReadOnly mConnect As SAFConnect
        Private mFields As New ISAFFields
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mEdit As Dictionary(Of String, Object)
        Private mIsNew As Boolean
        Private mError As String = ""
        Private mValid As Boolean = True
        Private ReadOnly mLinks As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private ReadOnly mLinkProperty As New ISAFProperty

        Public Sub New(ByVal connect As SAFConnect)
            mConnect = connect
        End Sub

        ''' <summary>An object over a host table of the other modules: its fields are the columns.</summary>
        Public Shared Function HostObject(ByVal connect As SAFConnect, ByVal table As String) As SAFObjectImpl
            Dim obj As New SAFObjectImpl(connect)
            For Each col In connect.Database.TableColumns(table)
                Dim f As ISAFField = obj.mFields.newField()
                f.Name = col.Key
                f.FType = SAFDatabase.TypeOfDecl(col.Value)
                obj.mFields.Add(f)
            Next
            obj.Query = "SELECT * FROM " & table
            Return obj
        End Function

        Private ReadOnly Property Db As SAFDatabase
            Get
                Return mConnect.Database
            End Get
        End Property

        ''' <summary>The table of a "SELECT * FROM table" query; Nothing for other queries.</summary>
        Public ReadOnly Property Table As String
            Get
                Dim m = Text.RegularExpressions.Regex.Match(Query, "^\s*SELECT\s+\*\s+FROM\s+(\w+)\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
                Return If(m.Success, m.Groups(1).Value, Nothing)
            End Get
        End Property

        Public Property Query As String = "" Implements ISAFObject.Query
        Public Property Filter As String = "" Implements ISAFObject.Filter
        Public Property Order As String = "" Implements ISAFObject.Order
        Public Property Tag As Object Implements ISAFObject.Tag
        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Public Property Parent As ISAFObject Implements ISAFObject.Parent

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(Table, "")
            End Get
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = newFields
            Return True
        End Function

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

#Region "Reading and moving"
        Public Function Init() As Boolean Implements ISAFObject.Init
            Dim sql As String = Query
            If Filter <> "" Then sql &= " WHERE " & Filter
            If Order <> "" Then sql &= " ORDER BY " & Order
            mRows = Db.Query(sql, If(TryCast(Attributes(SAFRoles.QueryArgs), Object()), New Object() {}))
            If mFields.Count = 0 AndAlso mRows.Count > 0 Then
                For Each name As String In mRows(0).Keys
                    Dim f As ISAFField = mFields.newField()
                    f.Name = name
                    mFields.Add(f)
                Next
            End If
            For Each row In mRows
                For Each f As ISAFField In mFields
                    If row.ContainsKey(f.Name) Then row(f.Name) = SAFDatabase.FromDb(row(f.Name), f.FType)
                Next
            Next
            mPos = 0
            mEdit = Nothing
            mIsNew = False
            mLinks.Clear()
            Return True
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Return Init()
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mEdit Is Nothing AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mEdit Is Nothing AndAlso mPos >= mRows.Count
            End Get
        End Property

        Private Function GoTo_(ByVal pos As Integer) As Boolean
            mEdit = Nothing
            mIsNew = False
            mLinks.Clear()
            mPos = Math.Max(-1, Math.Min(pos, mRows.Count))
            Return mPos >= 0 AndAlso mPos < mRows.Count
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return GoTo_(0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return GoTo_(mRows.Count - 1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return GoTo_(mPos + 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return GoTo_(mPos - 1)
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Return GoTo_(If(start Is Nothing, mPos, CInt(start)) + off)
        End Function

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                GoTo_(CInt(value))
            End Set
        End Property

        ''' <summary>Criteria "Field=Value" (Value may be quoted), searched from the first row, or
        ''' from the row after the current one for a direction other than 0.</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
            Dim parts() As String = vFind.Split("="c, 2)
            Dim name As String = parts(0).Trim()
            Dim value As String = parts(1).Trim().Trim("'"c)
            For i As Integer = If(direction = 0, 0, mPos + 1) To mRows.Count - 1
                Dim v As Object = Nothing
                If mRows(i).TryGetValue(name, v) AndAlso String.Equals(CStr(If(IsDBNull(v), "", v)), value, StringComparison.OrdinalIgnoreCase) Then Return GoTo_(i)
            Next
            GoTo_(mRows.Count)
            Return False
        End Function

        ''' <summary>The rows as an array (column, row), as GetRows of a recordset gives them.</summary>
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim first As Integer = If(start Is Nothing, Math.Max(mPos, 0), CInt(start))
            Dim last As Integer = If(rows < 0, mRows.Count, Math.Min(mRows.Count, first + rows)) - 1
            ' The fields argument is ignored in this stub, so every column of the rows is
            ' returned, whereas a recordset's GetRows returns only the fields named in that
            ' argument.
            Dim names As List(Of String) = If(mRows.Count > 0, mRows(0).Keys.ToList(), New List(Of String))
            Dim result(names.Count - 1, Math.Max(last - first, -1)) As Object
            For r As Integer = first To last
                For c As Integer = 0 To names.Count - 1
                    result(c, r - first) = mRows(r)(names(c))
                Next
            Next
            GoTo_(last + 1)
            Return result
        End Function
#End Region

#Region "Fields"
        Private Function FieldDef(ByVal name As String) As ISAFField
            Return mFields.ByName(name)
        End Function

        ''' <summary>A link field gives the object it names, filtered by its LinkQuery with &lt;?&gt;
        ''' replaced by this record's field named in LinkProperty.Value.</summary>
        Private Function Linked(ByVal f As ISAFField) As ISAFObject
            Dim obj As ISAFObject = Nothing
            If mLinks.TryGetValue(f.Name, obj) Then Return obj
            Dim key As Object = Field(CStr(f.LinkProperty.Value))
            Dim keyText As String = If(IsDBNull(key) OrElse key Is Nothing OrElse CStr(key) = "", "NULL", CStr(key))
            obj = mConnect.Parent.InitObject(f.LinkObject, , f.LinkQuery.Replace("<?>", keyText))
            mLinks(f.Name) = obj
            Return obj
        End Function

        Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim f As ISAFField = FieldDef(pIndex)
                If f IsNot Nothing AndAlso f.IsLink Then Return Linked(f)
                Dim row As Dictionary(Of String, Object) = If(mEdit, CurrentRow())
                Dim v As Object = Nothing
                If row.TryGetValue(pIndex, v) Then Return v
                If f IsNot Nothing Then Return DBNull.Value
                Throw New ArgumentException("Field not found: " & pIndex)
            End Get
            Set(ByVal value As Object)
                Dim f As ISAFField = FieldDef(pIndex)
                If f IsNot Nothing AndAlso f.IsLink Then
                    mLinks(f.Name) = CType(value, ISAFObject)
                    Return
                End If
                If mEdit Is Nothing Then mEdit = New Dictionary(Of String, Object)(CurrentRow(), StringComparer.OrdinalIgnoreCase)
                mEdit(pIndex) = If(f Is Nothing, If(value, DBNull.Value), Typed(value, f.FType))
            End Set
        End Property

        Private Function CurrentRow() As Dictionary(Of String, Object)
            If mPos < 0 OrElse mPos >= mRows.Count Then Throw New InvalidOperationException("There is no current record")
            Return mRows(mPos)
        End Function

        ''' <summary>A value as the field type holds it; the empty value of the type for Nothing.</summary>
        Private Shared Function Typed(ByVal v As Object, ByVal t As SAFDataType) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If TypeOf v Is String AndAlso CStr(v) = "" AndAlso t <> SAFDataType.SAFText AndAlso t <> SAFDataType.SAFMemo Then Return DBNull.Value
            Select Case t
                Case SAFDataType.SAFBoolean : Return CBool(v)
                Case SAFDataType.SAFShort, SAFDataType.SAFLong : Return CInt(v)
                Case SAFDataType.SAFDate : Return CDate(v)
                Case SAFDataType.SAFText, SAFDataType.SAFMemo, SAFDataType.SAFGUID : Return CStr(v)
                Case SAFDataType.SAFCurrency, SAFDataType.SAFDouble, SAFDataType.SAFDecimal : Return CDbl(v)
            End Select
            Return v
        End Function

        Private Shared Function EmptyValue(ByVal t As SAFDataType) As Object
            Select Case t
                Case SAFDataType.SAFBoolean : Return False
                Case SAFDataType.SAFDate : Return #12/30/1899#
                Case SAFDataType.SAFText, SAFDataType.SAFMemo, SAFDataType.SAFGUID : Return ""
            End Select
            Return 0
        End Function
#End Region

#Region "Attributes and validity"
        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Select Case index
                    Case ISAFObjectAttributeEnum.SAFErrorDescription : Return mError
                    Case ISAFObjectAttributeEnum.SAFOIsNew : Return mIsNew
                    Case ISAFObjectAttributeEnum.SAFObjAttrIsValid : Return mValid
                    Case ISAFObjectAttributeEnum.SAFOIsDirty : Return mEdit IsNot Nothing
                    Case ISAFObjectAttributeEnum.SAF_ObjectIsEmpty : Return mRows.Count = 0
                End Select
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, Nothing)
            End Get
            Set(ByVal value As Object)
                Select Case index
                    Case ISAFObjectAttributeEnum.SAFErrorDescription
                        mError = CStr(If(value, ""))
                        mValid = mError = ""
                    Case ISAFObjectAttributeEnum.SAFOIsNew : mIsNew = CBool(value)
                    Case ISAFObjectAttributeEnum.SAFObjAttrIsValid : mValid = CBool(value)
                    Case Else : mAttributes(index) = value
                End Select
            End Set
        End Property

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return mValid
            End Get
        End Property

        ''' <summary>The error text of an object whose save or delete failed: the classes copy
        ''' their engine's text in IsValid.</summary>
        Public Shared Function ErrorOf(ByVal obj As ISAFObject) As String
            Dim valid As Boolean = obj.IsValid
            Return CStr(obj.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
        End Function

        Private Function Fail(ByVal message As String) As Boolean
            mError = message
            mValid = False
            Return False
        End Function
#End Region

#Region "Writing"
        ''' <summary>A new record with every data field at its type's empty value; the key stays
        ''' empty until Update.</summary>
        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each f As ISAFField In mFields
                If Not f.IsLink Then mEdit(f.Name) = If(f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase), DBNull.Value, EmptyValue(f.FType))
            Next
            mIsNew = True
            mError = ""
            mValid = True
            mLinks.Clear()
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            mEdit = Nothing
            mIsNew = False
            Return True
        End Function

        ''' <summary>Asks the class's IsValid, then inserts or updates the row (the key from the
        ''' database). Once the class has raised its dotted-write flag, the linked objects it
        ''' changed are saved too. All in one transaction: a refusal writes nothing.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            mError = ""
            mValid = True
            Return InTransaction(AddressOf Save)
        End Function

        ''' <summary>Runs a write in a transaction of the database: committed when it succeeds,
        ''' else rolled back.</summary>
        Private Function InTransaction(ByVal write As Func(Of Boolean)) As Boolean
            Dim done As Boolean = False
            Db.BeginTrans()
            Try
                done = write()
            Finally
                If done Then Db.CommitTrans() Else Db.Rollback()
            End Try
            Return done
        End Function

        Private Function Save() As Boolean
            Dim id As Object = Nothing
            If mEdit IsNot Nothing Then
                If Parent IsNot Nothing AndAlso Not Parent.IsValid Then
                    Return Fail(CStr(If(Parent.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription), "")))
                End If
                If Table Is Nothing Then Return Fail("The query can't be updated: " & Query)
                Dim cols As Dictionary(Of String, String) = Db.TableColumns(Table)
                Dim names As New List(Of String), values As New List(Of Object)
                For Each kv In mEdit
                    If cols.ContainsKey(kv.Key) AndAlso Not kv.Key.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                        names.Add(kv.Key)
                        values.Add(kv.Value)
                    End If
                Next
                Try
                    If mIsNew Then
                        Dim marks = Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)
                        Db.Execute("INSERT INTO " & Table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", marks) & ")", values.ToArray())
                        id = Db.Scalar("SELECT last_insert_rowid()")
                    Else
                        id = mEdit("ID")
                        values.Add(id)
                        Dim sets = names.Select(Function(n, i) n & " = @p" & i)
                        Db.Execute("UPDATE " & Table & " SET " & String.Join(", ", sets) & " WHERE ID = @p" & names.Count, values.ToArray())
                    End If
                Catch ex As Microsoft.Data.Sqlite.SqliteException
                    Return Fail(ex.Message)
                End Try
            End If
            If CBool(If(Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK), False)) Then
                mAttributes.Remove(ISAFObjectAttributeEnum.SAF_FORCE_LINK)
                For Each lnk In mLinks.Values
                    If Not lnk.Update() Then Return Fail(ErrorOf(lnk))
                Next
            End If
            If id IsNot Nothing Then
                Dim fresh As New SAFObjectImpl(mConnect) With {.mFields = mFields, .Query = Query, .Filter = "ID = " & CLng(id)}
                fresh.Init()
                If mIsNew Then
                    mRows.Add(fresh.mRows(0))
                    mPos = mRows.Count - 1
                Else
                    mRows(mPos) = fresh.mRows(0)
                End If
                mEdit = Nothing
                mIsNew = False
            End If
            Return True
        End Function

        ''' <summary>Follows the class's relation list (object, its column that points here,
        ''' flag): a row flagged True refuses the delete while a record points here; a row flagged
        ''' False is owned and goes with this record. All in one transaction: a refusal anywhere
        ''' removes nothing.</summary>
        Public Function Delete() As Boolean Implements ISAFObject.Delete
            If EOF Then Return Fail("There is no current record")
            Return InTransaction(AddressOf Remove)
        End Function

        Private Function Remove() As Boolean
            Dim id As Object = CurrentRow()("ID")
            Dim relations As Object = If(Parent Is Nothing, Nothing, Parent.Attributes(ISAFObjectAttributeEnum.SAFRelations))
            Dim rel(,) As Object = TryCast(relations, Object(,))
            If rel IsNot Nothing Then
                For r As Integer = 0 To rel.GetUpperBound(0)
                    If CBool(rel(r, 2)) AndAlso Db.Scalar("SELECT COUNT(*) FROM " & CStr(rel(r, 0)) & " WHERE " & CStr(rel(r, 1)) & " = @p0", id) > 0 Then
                        Return Fail(mConnect.Parent.Translate("Err_RecordInUse") & ": " & CStr(rel(r, 0)))
                    End If
                Next
                For r As Integer = 0 To rel.GetUpperBound(0)
                    If Not CBool(rel(r, 2)) Then
                        Dim owned As ISAFObject = mConnect.Parent.InitObject(CStr(rel(r, 0)), , CStr(rel(r, 1)) & " = " & CLng(id))
                        While Not owned.EOF
                            If Not owned.Delete() Then Return Fail(ErrorOf(owned))
                        End While
                    End If
                Next
            End If
            Db.Execute("DELETE FROM " & Table & " WHERE ID = @p0", id)
            mRows.RemoveAt(mPos)
            GoTo_(mPos)
            Return True
        End Function
#End Region

#Region "Commands"
        ''' <summary>UpdateTableStruc makes the table; every other command does nothing here.</summary>
        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            If String.Equals(name, "UpdateTableStruc", StringComparison.OrdinalIgnoreCase) Then UpdateTableStruc()
            Return Nothing
        End Function

        ''' <summary>The table from the fields (ID the autoincrement key, link fields no columns),
        ''' the columns it lacks, and the indexes of the class's index list.</summary>
        Private Sub UpdateTableStruc()
            Dim cols As Dictionary(Of String, String) = Db.TableColumns(Table)
            Dim defs As New List(Of String)
            For Each f As ISAFField In mFields
                If f.IsLink OrElse cols.ContainsKey(f.Name) Then Continue For
                Dim def As String = If(f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase), "ID INTEGER PRIMARY KEY AUTOINCREMENT", f.Name & " " & ColumnType(f.FType))
                If cols.Count = 0 Then defs.Add(def) Else Db.Execute("ALTER TABLE " & Table & " ADD COLUMN " & def)
            Next
            If cols.Count = 0 Then Db.Execute("CREATE TABLE " & Table & " (" & String.Join(", ", defs) & ")")
            For Each entry In IndexEntries()
                If Not (entry.Key.StartsWith("I_") OrElse entry.Key.StartsWith("U_")) Then Continue For
                Dim unique As Boolean = entry.Key.StartsWith("U_") AndAlso entry.Value.Exists("Unique") AndAlso CBool(entry.Value.Children("Unique").Value)
                Db.Execute("CREATE " & If(unique, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & entry.Key & " ON " & Table & " (" & String.Join(", ", IndexFields(entry.Value)) & ")")
            Next
        End Sub

        ''' <summary>The entries of the class's index list; none without a class.</summary>
        Private Function IndexEntries() As Dictionary(Of String, SAFParams)
            Dim list As SAFParams = TryCast(If(Parent Is Nothing, Nothing, Parent.Attributes(ISAFObjectAttributeEnum.SAF_INDEXES)), SAFParams)
            Return If(list Is Nothing, New Dictionary(Of String, SAFParams), list.Children)
        End Function

        ''' <summary>The Field_1, Field_2... of an index entry.</summary>
        Private Shared Function IndexFields(ByVal entry As SAFParams) As List(Of String)
            Return entry.Children.Where(Function(c) c.Key.StartsWith("Field_")).Select(Function(c) CStr(c.Value.Value)).ToList()
        End Function

        Private Shared Function ColumnType(ByVal t As SAFDataType) As String
            Select Case t
                Case SAFDataType.SAFBoolean : Return "BOOLEAN"
                Case SAFDataType.SAFShort, SAFDataType.SAFLong : Return "INTEGER"
                Case SAFDataType.SAFDate : Return "DATETIME"
                Case SAFDataType.SAFText, SAFDataType.SAFMemo, SAFDataType.SAFGUID : Return "TEXT"
            End Select
            Return "REAL"
        End Function

        ''' <summary>For CheckUniqueFields: the fields of the first U_ entry whose values another row
        ''' holds too, as a message; "" when there is none.</summary>
        Public Function CheckUnique() As String
            Dim row As Dictionary(Of String, Object) = If(mEdit, CurrentRow())
            Dim id As Object = If(row.ContainsKey("ID"), row("ID"), DBNull.Value)
            For Each entry In IndexEntries().Where(Function(e) e.Key.StartsWith("U_"))
                Dim keys As List(Of String) = IndexFields(entry.Value)
                Dim args As New List(Of Object) From {id}
                Dim where As New List(Of String)
                For Each k In keys
                    where.Add(k & " = @p" & args.Count)
                    args.Add(SAFDatabase.DbValue(Field(k)))
                Next
                If Db.Scalar("SELECT COUNT(*) FROM " & Table & " WHERE ID IS NOT @p0 AND " & String.Join(" AND ", where), args.ToArray()) > 0 Then
                    Return String.Join(", ", keys) & ": " & mConnect.Parent.Translate("Err_NotUnique")
                End If
            Next
            Return ""
        End Function
#End Region

    End Class

End Namespace
