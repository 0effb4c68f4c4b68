Imports Fennoren.Shopaid.Data4Sql

Namespace Global.Fennoren.Web.Help

    Public Class Helper

        Private Shared ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
            "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
        Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}

        ''' <summary>
        ''' A new, closed connection to the shop database, made by the provider that Web.config's
        ''' connection string "Shopaid" names.
        ''' </summary>
        Public Shared Function GetConnection() As Common.DbConnection
            Dim Setting As Configuration.ConnectionStringSettings = Configuration.ConfigurationManager.ConnectionStrings("Shopaid")
            Dim Con As Common.DbConnection = Common.DbProviderFactories.GetFactory(Setting.ProviderName).CreateConnection()
            Con.ConnectionString = Setting.ConnectionString
            Return Con
        End Function

        ''' <summary>
        ''' The store's own value of the option whose ParameterKey is ParamKey, or Nothing when the
        ''' store has none. The commands join the connection's open transaction, if any.
        ''' </summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal ParamKey As String, ByVal StoreCode As Integer,
                                                       ByVal Con As Common.DbConnection, ByVal Trans As Common.DbTransaction) As String
            Dim Table As DataTable = ShopQuery.Fill(Con, "SELECT o.StoreSpecificValue FROM Option4Store o JOIN OptionParameter p" &
                " ON p.OptionGroupID = o.OptionGroupID AND p.ParameterID = o.ParameterID WHERE p.ParameterKey = @p0 AND o.StoreCode = @p1",
                ParamKey, StoreCode)
            If Table.Rows.Count = 0 OrElse IsDBNull(Table.Rows(0)(0)) Then Return Nothing
            Return Table.Rows(0)(0).ToString
        End Function

        ''' <summary>
        ''' The amount as an Indian bill writes it: 1234.50 gives "Rupees One Thousand Two Hundred
        ''' Thirty Four and Fifty Paise Only".
        ''' </summary>
        Public Shared Function AmountInWords(ByVal Amount As Decimal) As String
            Dim Rupees As Long = Math.Truncate(Amount)
            Dim Paise As Long = Math.Round((Amount - Rupees) * 100)
            Dim Words As String = "Rupees " & If(Rupees = 0, "Zero", NumberInWords(Rupees))
            If Paise > 0 Then Words &= " and " & NumberInWords(Paise) & " Paise"
            Return Words & " Only"
        End Function

        Private Shared Function NumberInWords(ByVal Number As Long) As String
            If Number >= 10000000 Then Return (NumberInWords(Number \ 10000000) & " Crore " & NumberInWords(Number Mod 10000000)).Trim
            If Number >= 100000 Then Return (NumberInWords(Number \ 100000) & " Lakh " & NumberInWords(Number Mod 100000)).Trim
            If Number >= 1000 Then Return (NumberInWords(Number \ 1000) & " Thousand " & NumberInWords(Number Mod 1000)).Trim
            If Number >= 100 Then Return (NumberInWords(Number \ 100) & " Hundred " & NumberInWords(Number Mod 100)).Trim
            If Number >= 20 Then Return (Tens(Number \ 10) & " " & Ones(Number Mod 10)).Trim
            Return Ones(Number)
        End Function

    End Class

End Namespace
