Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Xml
Imports Brinofen.Configuration

''' <summary>
''' The database the tests use, through the SQL Server stand-in (RENVATEC_CONNECTION overrides
''' it), and the settings the tasks read during one test.
''' </summary>
Public Module TestDatabase
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("RENVATEC_CONNECTION"),
        "Data Source=127.0.0.1;Initial Catalog=RENVATEC;User ID=renvatec;Password=renvatec")

    ''' <summary>The connection string and the given key/value pairs become the settings.</summary>
    Public Sub UseSettings(ParamArray pairs() As String)
        Dim settings As New NameValueCollection From {{"ConnectionString", ConnectionString}}
        For i = 0 To pairs.Length - 1 Step 2
            settings(pairs(i)) = pairs(i + 1)
        Next
        MxAppSettingsBase.Provider = New MxSettingsProvider(settings)
    End Sub

    ''' <summary>Runs SQL whose values are @p0, @p1, ... in order; returns the first value.</summary>
    Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(ConnectionString), command As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            conn.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A new empty folder for one test.</summary>
    Public Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "renvatec-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes a Core.xml holding the given Task elements and runs one pass of the Server Manager
    ''' over it; returns the program's exit code.
    ''' </summary>
    Public Function RunServerManager(ByVal folder As String, ParamArray tasks() As XElement) As Integer
        Dim core = Path.Combine(folder, "Core.xml")
        Call New XElement("Core", tasks).Save(core)
        Return RENVATEC.ServerManager.ServerManager.Main({"--once", core})
    End Function

    ''' <summary>A Core.xml Task element: class, key, constructor arguments.</summary>
    Public Function TaskElement(ByVal taskClass As String, ByVal key As String, ParamArray args() As String) As XElement
        Return New XElement("Task", New XAttribute("Class", taskClass), New XAttribute("Key", key),
                            args.Select(Function(a) New XElement("Arg", a)))
    End Function
End Module
