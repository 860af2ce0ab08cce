Imports System.IO
Imports ShopRestApi
Imports Xunit

' The shop stand-in, started in-process once for the tests on a data folder that each test refills.
Public Class ShopFixture
    Implements IDisposable

    ''' <summary>
    ''' The data folder is unique for each fixture instance. The shop server and every test in the
    ''' class share it.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "valtaza-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The field initializer hands the folder to the server before the constructor starts it.
    ''' </summary>
    Private ReadOnly _server As New ShopServer(Data)

    Public Sub New()
        _server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Dispose()
        ' The server is disposed before the folder is deleted, so it has stopped using the data
        ' first.
        Directory.Delete(Data, True)
    End Sub
End Class

' Runs ValtaZa.exe under Mono as a process against the shop stand-in, on a fresh copy of its data.
Public Class ValtaZaTests
    Implements IClassFixture(Of ShopFixture)

    Private ReadOnly _data As String

    Public Sub New(shop As ShopFixture)
        _data = shop.Data
        ' xUnit builds a new test class instance for each test, so each test deletes the folder
        ' and copies a fresh "data" tree to the same path the running server uses.
        If Directory.Exists(_data) Then Directory.Delete(_data, True)
        FileIO.FileSystem.CopyDirectory(Path.Combine(AppContext.BaseDirectory, "data"), _data)
    End Sub

    Private Function Run(job As String) As String
        Dim exe = Path.Combine(AppContext.BaseDirectory, "ValtaZa.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & job) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        Using p = Process.Start(info)
            p.StandardInput.Close() ' answers the key wait that follows an error
            ' Output is read to the end before waiting, which returns once the program closes its
            ' output.
            Dim output = p.StandardOutput.ReadToEnd()
            ' A program still running after 60 s fails the test.
            Assert.True(p.WaitForExit(60000))
            Return output
        End Using
    End Function

    Private Function Table(name As String) As String()
        Return File.ReadAllLines(Path.Combine(_data, "tables", name & ".csv"))
    End Function

    Private Function TmpFiles() As String()
        Dim folder = Path.Combine(_data, "tmpFile")
        ' A tmpFile folder that was never created counts as empty.
        Return If(Directory.Exists(folder), Directory.GetFiles(folder), New String() {})
    End Function

    <Fact>
    Public Sub Dati_LoadsEachFtpFileIntoItsTables()
        Dim output = Run("dati")

        Assert.Contains("Logged Out", output)
        ' Every error report shown in these tests contains lowercase "errore" ("Si è verificato un
        ' errore"), so this rules out the error path.
        Assert.DoesNotContain("errore", output)
        Assert.Contains("A100;Shampoo 250 ml;6.50", Table("articoli"))
        Assert.Contains("A102;Lacca 300 ml;9.90", Table("articoli"))
        Assert.Contains("C002;Parrucchieria Bianchi;Torino", Table("clienti"))
        ' The job leaves no working files behind in tmpFile.
        Assert.Empty(TmpFiles())
    End Sub

    <Fact>
    Public Sub Giacenze_LoadsStockTable()
        Dim output = Run("giacenze")

        Assert.Contains("Logged Out", output)
        Assert.Equal({"codice;magazzino;quantita", "A100;MI;40", "A101;MI;25", "A102;TO;12"}, Table("giacenze"))
        Assert.Empty(TmpFiles())
    End Sub

    <Fact>
    Public Sub Img_CopiesEachImageToImages()
        Dim output = Run("img")

        Assert.Contains("Logged Out", output)
        For Each name In {"A001.png", "A002.png"}
            ' Each image in ftp/img must reach Images unchanged, byte for byte.
            Assert.Equal(File.ReadAllBytes(Path.Combine(_data, "ftp", "img", name)), File.ReadAllBytes(Path.Combine(_data, "Images", name)))
        Next
    End Sub

    <Fact>
    Public Sub Ordini_ProcessesPendingOrders()
        Dim output = Run("ordini")

        Assert.Contains("Elaborazione degli ordini eseguita.", output)
        Assert.Contains("Logged Out", output)
        Assert.Equal({"ordine;cliente;totale", "ORD0001;C001;26.40", "ORD0002;C002;24.00"}, Table("ordini"))
        Assert.Empty(Directory.GetFiles(Path.Combine(_data, "orders", "pending")))
    End Sub

    <Theory>
    <InlineData("giacenze")>
    <InlineData("img")>
    Public Sub EmptyFtpFolder_LogsOutWithoutError(job As String)
        ' Job names double as folder names under ftp, so this empties the job's own FTP folder.
        For Each f In Directory.GetFiles(Path.Combine(_data, "ftp", job))
            File.Delete(f)
        Next

        Dim output = Run(job)

        Assert.Contains("Logged Out", output)
        Assert.DoesNotContain("errore", output)
    End Sub

    <Fact>
    Public Sub ImageLoadRefused_IsRetriedThenEndsWithError()
        ' A file named Images stands where the folder has to be, so loading images there fails.
        File.WriteAllText(Path.Combine(_data, "Images"), "") ' a file where the images folder goes

        Dim output = Run("img")

        Assert.Contains("Si è verificato un errore: Errore caricamento file da ftp - Images/A001.png", output)
    End Sub

    <Fact>
    Public Sub RefusedLogin_EndsWithLoginError()
        ' Giving demo_user a different password in users.json makes the shop refuse the program's
        ' login.
        File.WriteAllText(Path.Combine(_data, "users.json"), "{ ""demo_user"": ""altra"" }")

        Dim output = Run("dati")

        Assert.Contains("Si è verificato un errore: Errore Login - ""Credenziali non valide""", output)
        ' After the failed login no table has been written.
        Assert.False(File.Exists(Path.Combine(_data, "tables", "clienti.csv")))
    End Sub

    <Fact>
    Public Sub FtpFolderMissing_EndsWithListError()
        Directory.Delete(Path.Combine(_data, "ftp", "giacenze"), True)

        Dim output = Run("giacenze")

        Assert.Contains("Si è verificato un errore: Errore reperimento lista files - Cartella ftp non trovata: giacenze", output)
        ' "Logged Out" does not appear, so the program stops after the list error without logging
        ' out.
        Assert.DoesNotContain("Logged Out", output)
    End Sub

    <Fact>
    Public Sub RefusedTableUpdate_IsRetriedThenEndsWithError()
        ' With novita.csv gone and anagrafiche.csv holding one "XYZ" record, the table update has
        ' only the refused record to process.
        File.Delete(Path.Combine(_data, "ftp", "dati", "novita.csv"))
        File.WriteAllText(Path.Combine(_data, "ftp", "dati", "anagrafiche.csv"), "XYZ;1" & vbLf)

        Dim output = Run("dati")

        ' Splitting on a text that occurs n times gives n+1 pieces. The error line must therefore
        ' appear exactly 6 times before the program gives up.
        Assert.Equal(6, output.Split({"Errore aggiornamento tabella da file: Tipo record XYZ"}, StringSplitOptions.None).Length - 1)
        ' The final error names the working copy in tmpFile, whose name starts with the record
        ' type XYZ.
        Assert.Contains("Si è verificato un errore: Errore aggiornamento tabella da tmpFile/XYZ_anagrafiche.csv", output)
    End Sub

End Class
