Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Help
Imports Fennoren.Web.Util4ISPrint

''' <summary>
''' Prints bill IS 118 through the format that ISFormatFactory plugs in, on a new database made
''' from the schema and data.sql in a folder of each test's own.
''' </summary>
Public Class VelleliaPrintTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random temp folder and
    ''' database.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        ' This is set before Run opens the first connection, so the database is placed under this
        ' test's folder.
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
        ' Once System.Web starts, Mono reads the connection string from the Web.config of a hosted
        ' application's root; the page's own Web.config is copied beside the tests.
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' The schema and the data are joined into one text and sent as a single command, so the
        ' provider must run several statements in one go.
        Run(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "shopaid.sql")) &
            IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes the database and the printed bill together.
        IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection, so changes a test makes are committed before
    ''' the next Print reads them.
    ''' </summary>
    Private Sub Run(ByVal Sql As String)
        Using Con As Common.DbConnection = Helper.GetConnection()
            Con.Open()
            Using Cmd As Common.DbCommand = Con.CreateCommand()
                Cmd.CommandText = Sql
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The date literal is month/day, so the bill key is store 2, 9 June 2017, series IS, number
    ''' 118 by default. The bill is written into the test's folder.
    ''' </summary>
    Private Function Print(Optional ByVal Number As Integer = 118) As Object
        Dim PrintObject As IISPrint = ISFormatFactory.PlugFormat("Vellelia")
        PrintObject.StoreCode = 2
        PrintObject.TerminalNumber = 1
        PrintObject.TransactionDate = #6/9/2017#
        PrintObject.TransactionNumber = Number
        PrintObject.TransactionSeries = "IS"
        PrintObject.FilePath = Folder
        PrintObject.Mode = ""
        Return PrintObject.CreatePrint()
    End Function

    Private Function Bill() As String
        ' This reads the file that printing bill 118 leaves in the folder.
        Return IO.File.ReadAllText(IO.Path.Combine(Folder, "IS118.txt"))
    End Function

    Private Function Lines() As String()
        ' Removing CR before splitting on LF gives the same lines for CRLF and LF endings.
        Return Bill().Replace(vbCr, "").Split(vbLf)
    End Function

    <Fact>
    Public Sub PrintsTheBillLinesTotalsAndStoreFeed()
        Assert.Equal("1", Print())
        Dim Text As String = Bill()
        ' The bill lines must come out in the order Amoxil 500, Crocin, Zincovit.
        Assert.True(Text.IndexOf("Amoxil 500") < Text.IndexOf("Crocin") AndAlso Text.IndexOf("Crocin") < Text.IndexOf("Zincovit"))
        Assert.Contains("Zincovit                 APX ZB12   08/19    12.00   20    10  15.00 12%        13.00  291.20 R1", Text)
        Assert.Contains("Crocin                   GSK CR5             15.00    5     1  20.00 5%         18.00   94.50", Text)
        ' Three items and quantity 20 + 5 + 10 = 35. The total 465.50 less Zincovit's 291.20 and
        ' Crocin's 94.50 leaves 79.80 for Amoxil 500.
        Assert.Contains("Total   No of items:3                                35                                465.50", Text)
        Assert.Contains("12%                    30             330.00           39.60         1.40              371.00", Text)
        ' This is the same total, 465.50, as Helper.AmountInWords writes it.
        Assert.Contains(":Rupees Four Hundred Sixty Five and Fifty Paise Only", Text)
        ' The store's own ForwardFeed 3, not the global 5.
        Assert.EndsWith("valid as on the date of this bill." & Environment.NewLine & Space(3).Replace(" ", vbCrLf), Text)
    End Sub

    <Fact>
    Public Sub FeedFallsBackToTheGlobalParameterOnlyWhenTheStoreHasNone()
        ' After the store's own row for parameter 61 is deleted, the feed must come from the
        ' global OptionParameter value.
        Run("DELETE FROM Option4Store WHERE ParameterID = 61; UPDATE OptionParameter SET ParameterValue = '2' WHERE ParameterKey = 'LinesBottomSkip'")
        Assert.Equal("1", Print())
        ' Five line breaks at the end is the global value, where the first test saw the store's
        ' three.
        Assert.EndsWith("bill." & Environment.NewLine & Space(5).Replace(" ", vbCrLf), Bill())
        ' LinesBottomSkip 2, then the 7 blank lines that fill the page of 10 rows.
        Assert.Contains(" R1  " & Environment.NewLine & Space(9).Replace(" ", Environment.NewLine) & "-----", Bill())
        ' With neither a store value nor a global one, the print returns a message instead of "1".
        Run("DELETE FROM OptionParameter WHERE ParameterKey = 'ForwardFeed'")
        Assert.NotEqual("1", Print())
    End Sub

    <Fact>
    Public Sub BreaksThePageWithContinuedAndTheForwardFeed()
        ' Parameter 3 set to 1 leaves the first page with two rows, Amoxil 500 and Crocin.
        Run("UPDATE Option4Store SET StoreSpecificValue = '1' WHERE ParameterID = 3")
        Assert.Equal("1", Print())
        Dim Printed As String() = Lines()
        Dim Row As Integer = Array.FindIndex(Printed, Function(Line) Line.StartsWith("Amoxil 500"))
        ' The first page holds LinesPerPage4TO + 1 rows, each later page LinesPerPage4TO rows.
        Assert.StartsWith("Crocin", Printed(Row + 1))
        ' After the page's last row comes one empty line, then "Continued..." right-aligned in 62
        ' columns.
        Assert.Equal({"", "Continued...".PadLeft(62)}, Printed.Skip(Row + 2).Take(2))
        ' Then eleven empty lines (3 + 8) fill up to the next page, whose first row is Zincovit at
        ' Row + 15.
        Assert.Equal(Enumerable.Repeat("", 3 + 8), Printed.Skip(Row + 4).Take(11))
        Assert.StartsWith("Zincovit", Printed(Row + 15))
        ' Zincovit at Row + 15 is followed by an empty line, and the page again ends with
        ' "Continued..." at Row + 17.
        Assert.Equal("Continued...".PadLeft(62), Printed(Row + 17))
    End Sub

    <Fact>
    Public Sub PrintsTheReceivingStoreOrTheBlankBlockAndTheBrandOrClientName()
        Assert.Equal("1", Print())
        Dim Text As String = Bill()
        ' The store's brand name follows the two escape codes, right-aligned in 28 columns.
        Assert.Contains(Chr(27) & "G" & Chr(27) & "W1" & "Vellelia Medicals".PadLeft(28) & Environment.NewLine, Text)
        ' The customer name is the receiving store's name, found by the bill's CustomerCode.
        Assert.Contains("Customer Name:Branch Store                        Time  :10:30", Text)
        Assert.Contains("DL No        :DL-33                               TIN NO:TIN-33", Text)
        Assert.Contains("              Swaraj,East Fort" & Environment.NewLine & "              Thrissur-680001", Text)

        ' Clearing both the customer and the brand name makes the heading and the customer block
        ' take their other forms.
        Run("UPDATE ISBillHeader SET CustomerCode = NULL; UPDATE Store SET StoreBrandName = NULL WHERE StoreCode = 2")
        Assert.Equal("1", Print())
        Text = Bill()
        ' With no brand name the heading shows "Vellelia Pharma", without the ESC G code.
        Assert.Contains(Chr(27) & "W1" & "Vellelia Pharma".PadLeft(28) & Environment.NewLine, Text)
        ' With no customer, each label is padded to 50 columns and left blank.
        Assert.Contains("Customer Name:".PadRight(50) & "Time  :10:30", Text)
        Assert.Contains("Address      :".PadRight(50) & "User  :admin" & Environment.NewLine & vbCrLf & vbCrLf & "-----", Text)
    End Sub

    <Fact>
    Public Sub UnknownBillReturnsTheMessage()
        ' Bill 119 has no data, and CreatePrint returns a message rather than throwing.
        Assert.NotEqual("1", Print(119))
        ' Zero lines per page fails after the file is opened; the file is closed all the same.
        Run("UPDATE Option4Store SET StoreSpecificValue = '0' WHERE ParameterID = 3")
        Assert.NotEqual("1", Print())
        ' Opening with FileShare.None throws if any handle is still open on the file, so this
        ' shows the failed print closed it.
        IO.File.Open(IO.Path.Combine(Folder, "IS118.txt"), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
    End Sub

    <Fact>
    Public Sub AmountInWordsGroupsByCroreLakhThousandAndHundred()
        ' The string "1234.50" converts to Decimal: the rupees are 1234 and the paise 50.
        Assert.Equal("Rupees One Thousand Two Hundred Thirty Four and Fifty Paise Only", Helper.AmountInWords("1234.50"))
        ' 123405607 \ 10000000 = 12 crore, the remainder 3405607 gives 34 lakh, then 5607 gives 5
        ' thousand and 607 gives six hundred seven.
        Assert.Equal("Rupees Twelve Crore Thirty Four Lakh Five Thousand Six Hundred Seven Only", Helper.AmountInWords(123405607D))
        ' The remainder 0 after One Lakh gives "", which Trim drops, and the 5 paise are added.
        Assert.Equal("Rupees One Lakh and Five Paise Only", Helper.AmountInWords(100000.05D))
        ' Zero rupees is written as "Zero", since NumberInWords(0) would give "".
        Assert.Equal("Rupees Zero and Ninety Nine Paise Only", Helper.AmountInWords(0.99D))
    End Sub

End Class
