Imports System.ServiceModel
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports System.Xml.Serialization

Namespace FattPaWS

    ''' <summary>
    ''' Carries one notification returned by the upload service, made of a file name and the
    ''' notification's bytes, in addition to the members inherited from returnValues. The XmlType
    ''' namespace puts the type in the service's schema namespace, but Unqualified elements are
    ''' written without it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.79.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/")>  _
     Public Class returnNotifica
        Inherits returnValues

        ''' <summary>
        ''' The serializer writes these elements in their Order values, so nomefile comes before
        ''' notifica.
        ''' </summary>
        Private nomefileField As String

        ''' <summary>
        ''' Kept as the caller's raw bytes; in the XML they travel as base64 text and are decoded
        ''' back into a byte array when a reply is read.
        ''' </summary>
        Private notificaField() As Byte

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property nomefile() As String
            Get
                Return Me.nomefileField
            End Get
            Set(ByVal value As String)
                Me.nomefileField = value
                ' The inherited RaisePropertyChanged is given the name "Value", not "nomefile".
                ' Every setter in these classes does the same, so a listener sees one name
                ' whichever property changed.
                Me.RaisePropertyChanged("Value")
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary", Order:=1)>  _
        Public Property notifica() As Byte()
            Get
                Return Me.notificaField
            End Get
            Set(ByVal value As Byte())
                ' Only the array reference is stored. A caller that later changes the same array
                ' also changes what this object will serialize.
                Me.notificaField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries the list of invoice summaries returned by the service, alongside the members
    ''' inherited from returnValues.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.79.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
     Public Class returnFatturaPaSummary
        Inherits returnValues

        ''' <summary>
        ''' Each summary becomes its own repeated fatturapalist element with no enclosing list
        ''' element.
        ''' </summary>
        Private fatturapalistField() As fatturaPaSummary

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("fatturapalist", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True, Order:=0)>  _
        Public Property fatturapalist() As fatturaPaSummary()
            Get
                Return Me.fatturapalistField
            End Get
            Set(ByVal value As fatturaPaSummary())
                ' IsNullable on the element means a Nothing entry inside the array is written as
                ' an empty fatturapalist element marked xsi:nil, not dropped. The count of
                ' elements therefore matches the array length.
                Me.fatturapalistField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries a single block of bytes returned by the service, in addition to the members
    ''' inherited from returnValues.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.79.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/")>  _
     Public Class returnNotifiche
        Inherits returnValues

        ''' <summary>
        ''' Serialized as one base64 element, so the whole byte array is held in memory while the
        ''' message is built or read.
        ''' </summary>
        Private notifichezipField() As Byte

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary", Order:=0)>  _
        Public Property notifichezip() As Byte()
            Get
                Return Me.notifichezipField
            End Get
            Set(ByVal value As Byte())
                Me.notifichezipField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries a returned invoice file as raw bytes together with its summary object, both added to
    ''' the members inherited from returnValues.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.79.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/")>  _
    Public Class returnFatturaPa
        Inherits returnValues

        ''' <summary>
        ''' Written first as base64 text, since its Order is 0.
        ''' </summary>
        Private fatturapaField() As Byte

        ''' <summary>
        ''' Serialized as a nested element whose children come from fatturaPaSummary's own
        ''' serialization attributes.
        ''' </summary>
        Private fatturapasummaryField As fatturaPaSummary

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary", Order:=0)>  _
        Public Property fatturapa() As Byte()
            Get
                Return Me.fatturapaField
            End Get
            Set(ByVal value As Byte())
                Me.fatturapaField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property

        ''' <summary>
        ''' The summary is written after the file bytes because its Order is 1.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property fatturapasummary() As fatturaPaSummary
            Get
                Return Me.fatturapasummaryField
            End Get
            Set(ByVal value As fatturaPaSummary)
                Me.fatturapasummaryField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The four body members are wrapped in an UploadFatturaPa element and sent in Order 0 to 3,
    ''' which must match what the service expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="UploadFatturaPa", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)>  _
     Public Class UploadFatturaPaRequest

        ''' <summary>
        ''' With IsNullable set, a null file is sent as an xsi:nil element rather than left out.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=0), _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary", IsNullable:=True)> _
        Public filetosend() As Byte

        ''' <summary>
        ''' Written as the second child of the UploadFatturaPa wrapper. Unlike filetosend it has no
        ''' IsNullable, so a Nothing value leaves the element out of the message instead of sending
        ''' it as nil.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=1), _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public credenziale As String

        ''' <summary>
        ''' Third child of the wrapper, and like credenziale it is omitted from the message when
        ''' Nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=2), _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public dominio As String

        ''' <summary>
        ''' Last child of the wrapper, and it is also omitted when Nothing. To add a member after
        ''' it, give it Order 4 so the existing sequence is kept.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=3), _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public emailnotifica As String

        ''' <summary>
        ''' The serializer builds instances through this parameterless constructor before it fills
        ''' the fields.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Each parameter hides the field of the same name, so Me. is needed to assign the fields.
        ''' </summary>
        Public Sub New(ByVal filetosend() As Byte, ByVal credenziale As String, ByVal dominio As String, ByVal emailnotifica As String)
            ' Values are stored without checks, so any of the four may be Nothing. Only filetosend
            ' would then still appear as a nil element.
            MyBase.New()
            Me.filetosend = filetosend
            Me.credenziale = credenziale
            Me.dominio = dominio
            Me.emailnotifica = emailnotifica
        End Sub
    End Class

    ''' <summary>
    ''' Maps the service's UploadFatturaPaResponse wrapper element onto a single body member. WCF
    ''' reads the reply into this class before the caller sees the result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="UploadFatturaPaResponse", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)>  _
     Public Class UploadFatturaPaResponse

        ''' <summary>
        ''' The element is named return and has no namespace, so it must match the service reply
        ''' exactly.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public [return] As returnUploadValues

        ''' <summary>
        ''' Used when WCF builds the response from an incoming message; the return field is filled
        ''' afterwards from the body.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The parameter is bracketed because return is a keyword. The brackets keep it usable as
        ''' an identifier with the same XML name.
        ''' </summary>
        Public Sub New(ByVal [return] As returnUploadValues)
            MyBase.New()
            ' The returnUploadValues reference is stored as given, so the field is Nothing when
            ' Nothing is passed.
            Me.[return] = [return]
        End Sub
    End Class

End Namespace
