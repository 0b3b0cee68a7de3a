Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

''' <summary>
''' An XSLT stylesheet compiled once and applied to many documents. After Translate, Body holds
''' the inner markup of the output's body element, or the whole output where it has none.
''' </summary>
Public Class XmlTranslator

    Private ReadOnly m_xctTransform As New XslCompiledTransform()

    Public ReadOnly Property Body As String

    Public Shared Function FromFile(strPath As String) As XmlTranslator
        Dim xtTranslator As New XmlTranslator()
        xtTranslator.m_xctTransform.Load(strPath)
        Return xtTranslator
    End Function

    Public Sub Translate(xdDocument As XDocument)
        Dim sbOutput As New Text.StringBuilder()
        Using xrInput = xdDocument.CreateReader(), xwOutput = XmlWriter.Create(sbOutput, m_xctTransform.OutputSettings)
            m_xctTransform.Transform(xrInput, xwOutput)
        End Using
        Dim strOutput = sbOutput.ToString()
        _Body = strOutput
        Try
            Dim xeBody = XDocument.Parse(strOutput).Descendants().FirstOrDefault(Function(x) x.Name.LocalName.Equals("body", StringComparison.OrdinalIgnoreCase))
            If xeBody IsNot Nothing Then _Body = String.Concat(xeBody.Nodes().Select(Function(n) n.ToString()))
        Catch ex As XmlException
        End Try
    End Sub

End Class
