Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports FattPA.Frame.Common

Namespace FattPaWS

    ''' <summary>
    ''' Campi comuni a ogni risposta del servizio, nell'ordine in cui il servizio li scrive.
    ''' </summary>
    <Serializable(), DesignerCategory("code"), XmlType([Namespace]:="http://uploadservice.fatturapa.arubapec.it/")>
    Partial Public Class returnValues
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' These are backing fields; each setter also raises PropertyChanged with the property's
        ''' name.
        ''' </summary>
        Private descriptionField As String
        Private returnCodeField As String
        Private returnValueField As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Order 0 to 2 fixes the element sequence the XmlSerializer reads and writes. Unqualified
        ''' means these child elements carry no namespace.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property description() As String
            Get
                Return Me.descriptionField
            End Get
            Set(ByVal value As String)
                Me.descriptionField = value
                Me.RaisePropertyChanged("description")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property returnCode() As String
            Get
                Return Me.returnCodeField
            End Get
            Set(ByVal value As String)
                Me.returnCodeField = value
                Me.RaisePropertyChanged("returnCode")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=2)>
        Public Property returnValue() As String
            Get
                Return Me.returnValueField
            End Get
            Set(ByVal value As String)
                Me.returnValueField = value
                Me.RaisePropertyChanged("returnValue")
            End Set
        End Property

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Una fattura della lista del servizio: il nome che il servizio le ha dato e il suo stato.
    ''' </summary>
    <Serializable(), DesignerCategory("code"), XmlType([Namespace]:="http://uploadservice.fatturapa.arubapec.it/")>
    Partial Public Class fatturaPaSummary
        ''' <summary>
        ''' Unqualified, as in returnValues: filename and status are read without a namespace.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified)>
        Public Property filename As String

        <XmlElement(Form:=XmlSchemaForm.Unqualified)>
        Public Property status As String
    End Class

    ''' <summary>
    ''' ConfigurationName links the contract to the endpoint entry of that name, which the
    ''' parameterless ClientBase constructor loads from the program's configuration.
    ''' </summary>
    <ServiceContract([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", ConfigurationName:="FattPaWS.UploadService")>
    Public Interface UploadService

        ''' <summary>
        ''' Action "" sends an empty SOAP action, and ReplyAction "*" accepts any reply action.
        ''' XmlSerializerFormat makes WCF use the Xml attributes on the message classes.
        ''' </summary>
        <OperationContract(Action:="", ReplyAction:="*"), XmlSerializerFormat()>
        Function UploadFatturaPa(ByVal request As UploadFatturaPaRequest) As UploadFatturaPaResponse

        <OperationContract(Action:="", ReplyAction:="*"), XmlSerializerFormat()>
        Function UploadFatturaPaSigned(ByVal request As UploadFatturaPaSignedRequest) As UploadFatturaPaSignedResponse

        <OperationContract(Action:="", ReplyAction:="*"), XmlSerializerFormat()>
        Function ListFatturaPA(ByVal request As ListFatturaPARequest) As ListFatturaPAResponse

    End Interface

    ''' <summary>
    ''' IsWrapped puts the body members inside an UploadFatturaPaSigned element in the service
    ''' namespace. Order puts filetosend before emailnotifica.
    ''' </summary>
    <MessageContract(WrapperName:="UploadFatturaPaSigned", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)>
    Public Class UploadFatturaPaSignedRequest
        ''' <summary>
        ''' The bytes travel as base64 text. IsNullable writes a nil element when the array is
        ''' Nothing.
        ''' </summary>
        <MessageBodyMember([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=0),
         XmlElement(Form:=XmlSchemaForm.Unqualified, DataType:="base64Binary", IsNullable:=True)>
        Public filetosend() As Byte

        <MessageBodyMember([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=1),
         XmlElement(Form:=XmlSchemaForm.Unqualified)>
        Public emailnotifica As String
    End Class

    <MessageContract(WrapperName:="UploadFatturaPaSignedResponse", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)>
    Public Class UploadFatturaPaSignedResponse
        <MessageBodyMember([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=0),
         XmlElement(Form:=XmlSchemaForm.Unqualified)>
        Public [return] As returnUploadValues
    End Class

    <MessageContract(WrapperName:="ListFatturaPA", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)>
    Public Class ListFatturaPARequest
    End Class

    <MessageContract(WrapperName:="ListFatturaPAResponse", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)>
    Public Class ListFatturaPAResponse
        <MessageBodyMember([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=0),
         XmlElement(Form:=XmlSchemaForm.Unqualified)>
        Public [return] As returnFatturaPaSummary
    End Class

    ''' <summary>
    ''' Client del servizio di caricamento: indirizzo e binding dalla configurazione del programma,
    ''' timeout di invio da FattPAlogic.config.
    ''' </summary>
    Partial Public Class UploadServiceClient
        Inherits ClientBase(Of UploadService)

        ''' <summary>
        ''' After the base constructor has loaded the endpoint from configuration, the send timeout
        ''' is overridden from FattPAlogic.config in the program folder.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Dim doc As New XmlDocument()
            ' Substring(6) drops the "file:\" prefix of AppPath, leaving the program folder.
            doc.Load(GlobalFattPA.AppPath.Substring(6) & "\FattPAlogic.config")
            ' Reads the timeoutSend attribute of the first setting element under the Logic
            ' settings section. If that element is missing, the CType gives Nothing and the
            ' constructor throws.
            Dim timeout As String = CType(doc.SelectSingleNode("configuration/applicationSettings/FattPA.Logic.My.MySettings/setting"), XmlElement).GetAttribute("timeoutSend")
            ' An absent attribute reads as "" and keeps the configured timeout. Otherwise
            ' TimeSpan.Parse reads hh:mm:ss, so "00:01:30" becomes 90 seconds, the value
            ' SetSendTimeoutConfig(90) writes in the tests.
            If timeout <> "" Then Me.Endpoint.Binding.SendTimeout = TimeSpan.Parse(timeout)
        End Sub

        Public Function UploadFatturaPa(ByVal filetosend() As Byte, ByVal credenziale As String, ByVal dominio As String, ByVal emailnotifica As String) As returnUploadValues
            ' Each wrapper builds the request message, calls through the channel, and returns only
            ' its [return] member, so callers never handle the message classes.
            Return Me.Channel.UploadFatturaPa(New UploadFatturaPaRequest(filetosend, credenziale, dominio, emailnotifica)).[return]
        End Function

        Public Function UploadFatturaPaSigned(ByVal filetosend() As Byte, ByVal emailnotifica As String) As returnUploadValues
            ' The signed upload sends only the file and the notification email; credenziale and
            ' dominio are not part of its request.
            Return Me.Channel.UploadFatturaPaSigned(New UploadFatturaPaSignedRequest With {.filetosend = filetosend, .emailnotifica = emailnotifica}).[return]
        End Function

        Public Function ListFatturaPA() As returnFatturaPaSummary
            Return Me.Channel.ListFatturaPA(New ListFatturaPARequest()).[return]
        End Function
    End Class

End Namespace
