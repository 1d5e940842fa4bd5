Imports System.Text.RegularExpressions

Namespace Global.Brinofen.MsmqLibs
    Public Class MsmqHelper
        ''' <summary>
        ''' Splits a queue's format name ("FormatName:DIRECT=OS:srv1\private$\q", "DIRECT=TCP:10.1.1.1\private$\q")
        ''' or path ("srv1\private$\q") into the machine and the queue ("private$\q"). A name with
        ''' no machine is a private queue of this machine (".").
        ''' </summary>
        Public Shared Sub ParseFormatName(ByVal formatName As String, ByRef machineName As String, ByRef queueName As String)
            Dim path = Regex.Replace(formatName.Trim(), "^(FormatName:)?DIRECT=\w+:", "", RegexOptions.IgnoreCase)
            Dim slash = path.IndexOf("\"c)
            machineName = If(slash < 0, ".", path.Substring(0, slash))
            queueName = If(slash < 0, "private$\" & path, path.Substring(slash + 1))
        End Sub
    End Class
End Namespace
