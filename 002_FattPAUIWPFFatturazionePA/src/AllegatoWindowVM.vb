' Holds the state of the attachment dialog: a chosen file path, a required name and an optional
' description. It also keeps counters of characters left for name and description, which the Nome
' and Descrizione setters recompute on every assignment. SetFilePath fills path and name from a
' file picker, the KeyDown checks compare text length with the limits, and the Check functions
' validate before saving. SalvaAllegato reads the whole file, encodes it as Base64 and writes
' name, content and description onto the FatturaXml held since construction. Any exception while
' reading is shown in a message box and makes the save return False.
Imports FattPA.Logic.FatturazionePA
Imports System.Windows
Imports System.Windows.Controls
Imports FattPA.Frame.Domain
Imports System.Windows.Input
Imports System.IO
Imports System.Security.Cryptography
Imports FattPA.Frame.Common

Public Class AllegatoWindowVM
    Inherits ViewModelAncestor

#Region " Variabili "

    Private _logic As FattPaLogic
    Private _myWin As Window
    Private _selectedItem As FatturaXml
    Private _filePath As String = ""
    Private _nome As String = ""
    Private _descrizione As String
    ''' <summary>
    ''' Both counters start at the full limit, which matches an empty name and description.
    ''' </summary>
    Private _txtNomeRemChars As Integer = GlobalFattPA.MAX_LENGTH_Nome_Allegato
    Private _txtDescrizioneRemChars As Integer = GlobalFattPA.MAX_LENGTH_Descrizione_Allegato

#End Region

#Region " Proprieta "

    Public Shared PROP_FilePath As String = "FilePath"
    Public Property FilePath() As String
        Get
            Return _filePath
        End Get
        Set(ByVal value As String)
            _filePath = value
            RaisePropertyChanged(PROP_FilePath)
        End Set
    End Property

    Public Shared PROP_Nome As String = "Nome"
    Public Property Nome() As String
        Get
            Return _nome
        End Get
        Set(ByVal value As String)
            _nome = value

            Dim l As Integer = _nome.Length
            Dim max As Integer = GlobalFattPA.MAX_LENGTH_Nome_Allegato
            ' Remaining is limit minus length; with a limit of 50, a 12-character name leaves 38.
            Me.TxtNomeRemChars = max - l

            RaisePropertyChanged(PROP_Nome)
        End Set
    End Property

    Public Shared PROP_Descrizione As String = "Descrizione"
    Public Property Descrizione() As String
        Get
            Return _descrizione
        End Get
        Set(ByVal value As String)
            _descrizione = value

            Dim l As Integer = _descrizione.Length
            Dim max As Integer = GlobalFattPA.MAX_LENGTH_Descrizione_Allegato
            Me.TxtDescrizioneRemChars = max - l

            RaisePropertyChanged(PROP_Descrizione)
        End Set
    End Property

    Public Shared PROP_TxtNomeRemChars As String = "TxtNomeRemChars"
    Public Property TxtNomeRemChars() As Integer
        Get
            Return _txtNomeRemChars
        End Get
        Set(ByVal value As Integer)
            _txtNomeRemChars = value
            RaisePropertyChanged(PROP_TxtNomeRemChars)
        End Set
    End Property

    Public Shared PROP_TxtDescrizioneRemChars As String = "TxtDescrizioneRemChars"
    Public Property TxtDescrizioneRemChars() As Integer
        Get
            Return _txtDescrizioneRemChars
        End Get
        Set(ByVal value As Integer)
            _txtDescrizioneRemChars = value
            RaisePropertyChanged(PROP_TxtDescrizioneRemChars)
        End Set
    End Property

#End Region

#Region " Costruttore "

    Public Sub New(ByRef callingWindow As Window, ByRef selectedItem As FatturaXml)
        MyBase.New()
        _logic = New FattPaLogic
        _myWin = callingWindow
        _selectedItem = selectedItem
    End Sub

#End Region

#Region " Funzioni "

    Public Sub SetFilePath()
        Dim fileSelect As New System.Windows.Forms.OpenFileDialog()
        fileSelect.CheckFileExists = True
        fileSelect.CheckPathExists = True
        fileSelect.Title = "FatturazionePA"
        fileSelect.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
        If fileSelect.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            FilePath = fileSelect.FileName

            ' The name is the text after the last backslash, so C:\Docs\fattura.pdf gives
            ' fattura.pdf. It is cut to the name limit, and assigning Nome also refreshes the
            ' remaining-characters counter.
            Dim nome As String = FilePath.Substring(FilePath.LastIndexOf("\") + 1)
            If nome.Length > GlobalFattPA.MAX_LENGTH_Nome_Allegato Then
                nome = nome.Substring(0, GlobalFattPA.MAX_LENGTH_Nome_Allegato)
            End If
            Me.Nome = nome
        End If
    End Sub

    Public Sub CheckNomeLength(sender As Object, e As KeyEventArgs)
        Dim textBoxCurrentTextLength As Integer
        textBoxCurrentTextLength = (TryCast(sender, TextBox)).Text.Length

        ' Compares the sender box's current length with the name limit and marks the key handled
        ' at or above it, so the view can stop further input there.
        If textBoxCurrentTextLength >= GlobalFattPA.MAX_LENGTH_Nome_Allegato Then
            e.Handled = True
        End If
    End Sub

    Public Sub CheckDescrizioneLength(sender As Object, e As KeyEventArgs)
        Dim textBoxCurrentTextLength As Integer
        textBoxCurrentTextLength = (TryCast(sender, TextBox)).Text.Length

        ' Same rule as the name check, using the description limit.
        If textBoxCurrentTextLength >= GlobalFattPA.MAX_LENGTH_Descrizione_Allegato Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Accepts any non-empty path; that the file exists is enforced only by the dialog's
    ''' CheckFileExists when the path is picked.
    ''' </summary>
    Public Function CheckFilePath() As Boolean
        If String.IsNullOrEmpty(Me.FilePath) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The name is required and may not contain any character invalid in file names; for example, a
    ''' name containing a colon fails.
    ''' </summary>
    Public Function CheckNome() As Boolean
        If String.IsNullOrEmpty(Me.Nome) Then
            Return False
        Else
            If Me.Nome.IndexOfAny(IO.Path.GetInvalidFileNameChars) <> -1 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' The description is optional: empty or Nothing passes, otherwise it follows the same
    ''' invalid-character rule as the name.
    ''' </summary>
    Public Function CheckDescrizione() As Boolean
        If String.IsNullOrEmpty(Me.Descrizione) Then
            Return True
        Else
            If Me.Descrizione.IndexOfAny(IO.Path.GetInvalidFileNameChars) <> -1 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    'Salva il file selezionato come allegato
    Public Function SalvaAllegato() As Boolean
        Dim allegato As String = ""

        ' Encoding runs before any assignment, so a read failure leaves the invoice object
        ' unchanged.
        Try
            'Leggi il file selezionato nella stringa allegato
            allegato = EncodeWithString(Me.FilePath)

            'Inserisci gli attributi nell'oggetto fatturaXml
            _selectedItem.NomeAllegato = Me.Nome
            _selectedItem.Allegato = allegato
            _selectedItem.DescrizioneAllegato = Me.Descrizione
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
            Return False
        End Try

        Return True
    End Function

    'codifica un file passato per parametro in una stringa in base64
    Public Function EncodeWithString(ByVal inputFileName As String) As String
        Dim fileContents() As Byte
        Dim outStr As String

        'apri il file
        Try
            ' ReDim to Length - 1 gives an array of exactly Length bytes: a 1024-byte file gets
            ' indices 0 to 1023, and an empty file gets an empty array.
            Dim inFile As New FileStream(inputFileName, FileMode.Open, FileAccess.Read)

            'leggi il contenuto del file nella stringa di byte
            ReDim fileContents(inFile.Length - 1)
            inFile.Read(fileContents, 0, inFile.Length)
            inFile.Close()
        Catch ex As Exception
            Console.WriteLine("{0}", ex.Message)
            ' A file that cannot be read fails the save, so no empty attachment is stored.
            Throw
        End Try

        Try
            'Codifica
            outStr = Convert.ToBase64String(fileContents, 0, fileContents.Length)
        Catch ex As ArgumentNullException
            Console.WriteLine("Binary data array is null.")
            Return ""
        End Try

        ' Base64 uses four characters per three bytes, rounded up: 1024 bytes become 1368
        ' characters, and an empty file becomes an empty string.
        Return outStr
    End Function

#End Region

End Class
