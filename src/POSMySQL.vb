Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    ''' <summary>Database access of the POS: the connection and a query helper.</summary>
    Public Class CDBUtil

        ''' <summary>Opens a connection with the "POSMySQL" connection string of Web.config.</summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>Runs a query with the given parameters and returns its rows.</summary>
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection, ByVal ParamArray parameters() As MySqlParameter) As DataTable
            Dim dtResult As New DataTable
            Using objCmd As New MySqlCommand(strSQL, objCnn)
                objCmd.Parameters.AddRange(parameters)
                Using objAdapter As New MySqlDataAdapter(objCmd)
                    objAdapter.Fill(dtResult)
                End Using
            End Using
            Return dtResult
        End Function
    End Class

    ''' <summary>How numbers are shown: the culture name and the .NET format string for amounts.</summary>
    Public Class FormatClass
        Public CultureString As String
        Public CurrencyFormat As String
    End Class

    Public Class UtilityFunction

        ''' <summary>Fills formatObject from the FormatSetting row whose id is formatID.</summary>
        Public Sub FormatParam(ByVal formatObject As FormatClass, ByVal formatID As Integer, ByVal objCnn As MySqlConnection)
            Dim dtFormat As DataTable = New CDBUtil().List("SELECT CultureString, CurrencyFormat FROM FormatSetting WHERE FormatID = @FormatID", objCnn, New MySqlParameter("@FormatID", formatID))
            formatObject.CultureString = dtFormat.Rows(0)("CultureString")
            formatObject.CurrencyFormat = dtFormat.Rows(0)("CurrencyFormat")
        End Sub
    End Class

End Namespace
