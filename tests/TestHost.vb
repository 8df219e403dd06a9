' Starts the module on a new database file the way example/ does, for each test.
Public Module TestHost

    ''' <summary>A server on a new database file, started as example/ starts it; licensed only
    ''' when the test asks for it.</summary>
    Public Function NewServer(Optional ByVal licensed As Boolean = False) As SAFServer
        Dim server As SAFServer = Example.Program.Start(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"), 1)
        If licensed Then server.Attributes(SAFServerAttributeEnum.SAF_saModuleManufacturing) = True
        Return server
    End Function

    ''' <summary>Adds a record as example/ does (fields, Update, AfterUpdate) and returns its ID.</summary>
    Public Function Add(ByVal server As SAFServer, ByVal safType As String, ByVal ParamArray pairs() As String) As Integer
        Dim obj As ISAFObject = server.InitObject(safType, , "0=1")
        obj.AddNew()
        Dim result As String = Example.Program.Save(server, obj, pairs)
        Assert.StartsWith("ID=", result)
        Return CInt(result.Substring(3))
    End Function

    ''' <summary>The first row of a query.</summary>
    Public Function Row(ByVal server As SAFServer, ByVal sql As String) As ISAFObject
        Dim obj As ISAFObject = server.InitObject(sql)
        Assert.False(obj.EOF, sql)
        Return obj
    End Function

End Module
