''' <summary>
''' Loads settings.xml from the application base directory once, at construction, with the XML
''' resolver disabled, and answers XPath queries against that document. A missing node yields an
''' empty string, but a missing attribute on a found node raises an error. The timeout is parsed as
''' Double and then passed through CInt, so "30.5" gives 30 and "30.6" gives 31.
''' </summary>
Public Class Settings

#Region "Declarations"

  Private _settings As System.Xml.XmlDocument

#End Region

#Region "Constructor"

  Public Sub New()
    Try
      _settings = New Xml.XmlDocument
      _settings.XmlResolver = Nothing
      _settings.Load(AppDomain.CurrentDomain.BaseDirectory & "settings.xml")
    Catch ex As Exception
      Throw ex
    End Try
  End Sub

#End Region

#Region "Functions"

  Public Function GetValueByXPath(ByVal xPath As String, ByVal attributeName As String) As String
    Try
      Dim oNode As System.Xml.XmlNode = _settings.SelectSingleNode(xPath)
      If Not oNode Is Nothing Then
        Return oNode.Attributes(attributeName).Value
      End If
      Return ""
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Public Function GetNodeByXPath(ByVal xPath As String) As System.Xml.XmlNode
    Try
      Return _settings.SelectSingleNode(xPath)
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  Public Function GetSqlTimeout() As Integer
    Try
      Return CInt(Convert.ToDouble(_settings.SelectSingleNode("root/config/SqlTimeout").Attributes("seconds").InnerText))
    Catch ex As Exception
      Throw ex
    End Try
  End Function

#End Region


End Class
