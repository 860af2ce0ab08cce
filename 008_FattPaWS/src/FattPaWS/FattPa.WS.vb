' Defines the SOAP data shapes for an upload service client. One is a wrapped response message
' whose single string body element carries the monitor check result. The other is an
' XML-serialized upload result that extends returnValues with the uploaded file's name.
Option Strict On
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports System.Xml.Serialization

Namespace FattPaWS

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.ServiceModel.MessageContractAttribute(WrapperName:="monitorcheckResponse", WrapperNamespace:="http://uploadservice.fatturapa.arubapec.it/", IsWrapped:=True)> _
    Public Class monitorcheckResponse

        ''' <summary>
        ''' Order 0 and the Unqualified form place this element first inside the wrapper, with no
        ''' namespace prefix.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/", Order:=0)> _
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> _
        Public [return] As String

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' The brackets let the reserved word Return name both the parameter and the field, and Me.
        ''' selects the field.
        ''' </summary>
        Public Sub New(ByVal [return] As String)
            MyBase.New
            Me.[return] = [return]
        End Sub
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.79.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://uploadservice.fatturapa.arubapec.it/")>  _
    Public Class returnUploadValues
        Inherits returnValues

        Private uploadFilenameField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property uploadFilename() As String
            Get
                Return Me.uploadFilenameField
            End Get
            Set
                ' The value is stored before the inherited notification is raised, so listeners
                ' read the new name.
                Me.uploadFilenameField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property
    End Class

End Namespace
