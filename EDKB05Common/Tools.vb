''' <summary>
''' Returns True only when the DataSet's first table has rows; later tables are ignored, and Nothing
''' raises an exception.
''' </summary>
Public Class Tools
#Region "Dataset functions"

  Public Shared Function IsDataSetValid(ByVal ds As DataSet) As Boolean
    Try
      If ds.Tables.Count > 0 Then
        If ds.Tables(0).Rows.Count > 0 Then
          Return True
        End If
      End If
      Return False
    Catch ex As Exception
      Throw ex
    End Try
  End Function

#End Region


End Class
