Imports System.IO

Public Class Datenbank
  Public Shared Function GetDSN() As String
    Try
      Dim oReader As System.IO.StreamReader
      oReader = System.IO.File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "journaleconn.cfg")
      ' Only the first line is returned, or Nothing when the file is empty; the file is read from
      ' the application base directory.
      Dim sTemp As String = oReader.ReadLine
      oReader.Close()
      Return sTemp

    Catch ex As Exception
      Throw ex
    End Try

  End Function

End Class
