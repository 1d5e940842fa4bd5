Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

Namespace Global.RENVATEC.Generic
    Partial Public Class cls_RENVATEC_XsltUtil
        ''' <summary>Runs the document through each stylesheet (XmlReader) of the pipeline in turn; the last output, from its start.</summary>
        Public Shared Function TransformToStream(ByVal pipeline As Microsoft.VisualBasic.Collection, ByVal input As XmlDocument) As MemoryStream
            ' With an empty pipeline the loop never runs, so this empty stream is what the caller
            ' gets back.
            Dim output As New MemoryStream
            Dim current As IXPathNavigable = input
            Dim stylesheets = pipeline.Cast(Of XmlReader)().ToList()
            For i = 0 To stylesheets.Count - 1
                Dim transform As New XslCompiledTransform
                transform.Load(stylesheets(i))
                output = New MemoryStream
                transform.Transform(current, Nothing, output)
                ' Rewinding lets the next XPathDocument read this output from its start, and
                ' leaves the returned stream ready to read.
                output.Position = 0
                ' Only outputs between stylesheets are parsed again; the last one stays a stream.
                If i < stylesheets.Count - 1 Then current = New XPathDocument(output)
            Next
            Return output
        End Function
    End Class
End Namespace
