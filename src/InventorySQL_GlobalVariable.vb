Imports MySql.Data.MySqlClient

Partial Friend Class InventorySQL

#Region " Program setting and language (ClassGlobalVariable) "

    ''' <summary>
    ''' The ProgramPropertyValue rows of one program type and key, one row per PropertyID.
    ''' </summary>
    Public Shared Function ListProgramPropertyValue(ByVal objCnn As MySqlConnection, ByVal programTypeID As Integer, ByVal keyID As Integer) As DataTable
        Dim strSQL As String = "Select ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue " & _
                               "From ProgramPropertyValue Where ProgramTypeID = @programTypeID AND KeyID = @keyID"
        Return ListWithParameters(strSQL, objCnn, New MySqlParameter("@programTypeID", programTypeID), New MySqlParameter("@keyID", keyID))
    End Function

    ''' <summary>
    ''' The texts of one language (LangID, TextID, LangText), as
    ''' POSInventoryLangModule.GetLanguageText reads them.
    ''' </summary>
    Public Shared Function ListLanguageText(ByVal objCnn As MySqlConnection, ByVal langID As Integer) As DataTable
        Dim strSQL As String = "Select LangID, TextID, LangText From LanguageText Where LangID = @langID"
        Return ListWithParameters(strSQL, objCnn, New MySqlParameter("@langID", langID))
    End Function

#End Region

#Region " Select with parameters "

    ''' <summary>
    ''' Runs a Select whose values are @name parameters on objCnn and returns its rows.
    ''' </summary>
    Friend Shared Function ListWithParameters(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal ParamArray parameters() As MySqlParameter) As DataTable
        Dim dt As New DataTable
        Using cmd As New MySqlCommand(strSQL, objCnn)
            cmd.Parameters.AddRange(parameters)
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#End Region

End Class
