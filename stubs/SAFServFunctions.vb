' Stand-in for the SAF framework's helper library (Mellaria.SAF.ServFunctions): the functions the
' Manufacturing module calls, working on the stand-in server's params and database.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.Server

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ' A path may come as separate parts or as one array of parts.
        Private Function PathOf(ByVal path() As Object) As List(Of String)
            Dim list As New List(Of String)
            For Each p As Object In path
                If TypeOf p Is Array AndAlso TypeOf p IsNot String Then
                    For Each q As Object In CType(p, Array)
                        list.Add(CStr(q))
                    Next
                Else
                    list.Add(CStr(p))
                End If
            Next
            Return list
        End Function

        ''' <summary>The value at a path of the params tree; Nothing where there is none.</summary>
        Public Property ParamsValue(ByVal params As ISAFParams, ByVal ParamArray path() As Object) As Object
            Get
                Dim n As SAFParams = CType(params, SAFParams).Node(PathOf(path), False)
                Return If(n Is Nothing, Nothing, n.Value)
            End Get
            Set(ByVal value As Object)
                CType(params, SAFParams).Node(PathOf(path), True).Value = value
            End Set
        End Property

        ''' <summary>How many entries stand under the path.</summary>
        Public Function ParamsCount(ByVal params As ISAFParams, ByVal ParamArray path() As Object) As Integer
            Dim n As SAFParams = CType(params, SAFParams).Node(PathOf(path), False)
            Return If(n Is Nothing, 0, n.Children.Count)
        End Function

        Public Function ExistsTable(ByVal conn As ISAFConnect, ByVal table As String) As Boolean
            Return CType(conn, SAFConnect).Database.TableColumns(table).Count > 0
        End Function

        ''' <summary>The employee of the connection's user (SAFUser.IDEREmployee), 0 where none.</summary>
        Public Function GetEmployeeID(ByVal conn As ISAFConnect) As Integer
            Dim v As Object = CType(conn, SAFConnect).Database.Scalar("SELECT IDEREmployee FROM SAFUser WHERE ID = @p0", conn.UserID)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        End Function

        ''' <summary>A date as an SQL literal in the stored form, with or without the time, quoted or not.</summary>
        Public Function SQLDate(ByVal value As Object, Optional ByVal withTime As Boolean = True, Optional ByVal quoted As Boolean = True) As String
            Dim s As String = SAFDatabase.DateText(CDate(value), withTime)
            Return If(quoted, "'" & s & "'", s)
        End Function

        ''' <summary>A new data-exchange code, unique among the object's table rows.</summary>
        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal prefix As String = "") As String
            Return prefix & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>For each U_ entry of the object's index list, another row holding the same
        ''' values: the message naming the fields; "" when there is none.</summary>
        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Return CType(obj, SAFObjectImpl).CheckUnique()
        End Function

        ''' <summary>ID fields holding 0 become NULL.</summary>
        Public Sub CheckIDFields(ByVal obj As ISAFObject)
            For Each f As ISAFField In obj.Fields
                If Not f.IsLink AndAlso f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) AndAlso f.Name.Length > 2 _
                    AndAlso Not IsDBNull(obj.Field(f.Name)) AndAlso obj.Field(f.Name) IsNot Nothing AndAlso Val(obj.Field(f.Name)) = 0 Then
                    obj.Field(f.Name) = DBNull.Value
                End If
            Next
        End Sub

    End Module

End Namespace
