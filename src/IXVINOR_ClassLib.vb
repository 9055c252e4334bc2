Namespace Global.IXVINOR_ClassLib
    Public Module Objets
        ''' <summary>
        ''' Doubles the quotes so that the value stays whole inside a quoted SQL string.
        ''' </summary>
        Public Function StrClean(ByVal pValue As String) As String
            Return pValue.Replace("'", "''")
        End Function
    End Module
End Namespace
