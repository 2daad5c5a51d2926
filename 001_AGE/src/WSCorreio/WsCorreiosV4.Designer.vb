Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace WSCorreio
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://cliente.bean.master.sigep.bsb.correios.com.br/")>  _
    Partial Public Class SQLException
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private errorCodeField As Integer
        
        Private errorCodeFieldSpecified As Boolean
        
        Private sQLStateField As String
        
        Private messageField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property errorCode() As Integer
            Get
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
                Me.RaisePropertyChanged("errorCode")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property errorCodeSpecified() As Boolean
            Get
                Return Me.errorCodeFieldSpecified
            End Get
            Set
                Me.errorCodeFieldSpecified = value
                Me.RaisePropertyChanged("errorCodeSpecified")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=1, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property sQLState() As String
            Get
                Return Me.sQLStateField
            End Get
            Set
                Me.sQLStateField = value
                Me.RaisePropertyChanged("sQLState")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://cliente.bean.master.sigep.bsb.correios.com.br/")>  _
    Partial Public Class servicoAdicionalXML
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private categoriaField As String
        
        Private codigoField As String
        
        Private descricaoField As String
        
        Private maximoValorDeclaradoField As Double
        
        Private maximoValorDeclaradoFieldSpecified As Boolean
        
        Private minimoValorDeclaradoField As Double
        
        Private minimoValorDeclaradoFieldSpecified As Boolean
        
        Private siglaField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property categoria() As String
            Get
                Return Me.categoriaField
            End Get
            Set
                Me.categoriaField = value
                Me.RaisePropertyChanged("categoria")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=1, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property codigo() As String
            Get
                Return Me.codigoField
            End Get
            Set
                Me.codigoField = value
                Me.RaisePropertyChanged("codigo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property descricao() As String
            Get
                Return Me.descricaoField
            End Get
            Set
                Me.descricaoField = value
                Me.RaisePropertyChanged("descricao")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=3, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property maximoValorDeclarado() As Double
            Get
                Return Me.maximoValorDeclaradoField
            End Get
            Set
                Me.maximoValorDeclaradoField = value
                Me.RaisePropertyChanged("maximoValorDeclarado")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property maximoValorDeclaradoSpecified() As Boolean
            Get
                Return Me.maximoValorDeclaradoFieldSpecified
            End Get
            Set
                Me.maximoValorDeclaradoFieldSpecified = value
                Me.RaisePropertyChanged("maximoValorDeclaradoSpecified")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=4, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property minimoValorDeclarado() As Double
            Get
                Return Me.minimoValorDeclaradoField
            End Get
            Set
                Me.minimoValorDeclaradoField = value
                Me.RaisePropertyChanged("minimoValorDeclarado")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property minimoValorDeclaradoSpecified() As Boolean
            Get
                Return Me.minimoValorDeclaradoFieldSpecified
            End Get
            Set
                Me.minimoValorDeclaradoFieldSpecified = value
                Me.RaisePropertyChanged("minimoValorDeclaradoSpecified")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=5, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property sigla() As String
            Get
                Return Me.siglaField
            End Get
            Set
                Me.siglaField = value
                Me.RaisePropertyChanged("sigla")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://cliente.bean.master.sigep.bsb.correios.com.br/")>  _
    Partial Public Class enderecoERP
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Property bairro As String
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Property cidade As String
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Property complemento2 As String
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Property [end] As String
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> Public Property uf As String
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="consultaCEP", WrapperNamespace:="http://cliente.bean.master.sigep.bsb.correios.com.br/", IsWrapped:=True)>  _
    Partial Public Class consultaCEPRequest
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://cliente.bean.master.sigep.bsb.correios.com.br/", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public cep As String
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="consultaCEPResponse", WrapperNamespace:="http://cliente.bean.master.sigep.bsb.correios.com.br/", IsWrapped:=True)>  _
    Partial Public Class consultaCEPResponse
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://cliente.bean.master.sigep.bsb.correios.com.br/", Order:=0),  _
         System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public [return] As enderecoERP
    End Class

    <System.ServiceModel.ServiceContractAttribute([Namespace]:="http://cliente.bean.master.sigep.bsb.correios.com.br/", ConfigurationName:="WSCorreio.AtendeCliente")>  _
    Public Interface AtendeCliente
        <System.ServiceModel.OperationContractAttribute(Action:="", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)>  _
        Function consultaCEP(ByVal request As consultaCEPRequest) As consultaCEPResponse
    End Interface

    Partial Public Class AtendeClienteClient
        Inherits System.ServiceModel.ClientBase(Of AtendeCliente)
        Implements AtendeCliente

        ' The service's address is the setting URLCorreios (its default the Correios address, over HTTPS).
        Public Sub New()
            MyBase.New(If(My.Settings.URLCorreios.StartsWith("https:"), CType(New System.ServiceModel.BasicHttpsBinding() With {.MaxReceivedMessageSize = Integer.MaxValue}, System.ServiceModel.Channels.Binding),
                          New System.ServiceModel.BasicHttpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue}),
                       New System.ServiceModel.EndpointAddress(My.Settings.URLCorreios))
        End Sub

        Private Function AtendeCliente_consultaCEP(ByVal request As consultaCEPRequest) As consultaCEPResponse Implements AtendeCliente.consultaCEP
            Return MyBase.Channel.consultaCEP(request)
        End Function

        ' Mono's WCF channels have no Task-based operations: the call runs synchronously on a task.
        Public Function consultaCEPAsync(ByVal cep As String) As System.Threading.Tasks.Task(Of consultaCEPResponse)
            Return System.Threading.Tasks.Task.Run(Function() CType(Me, AtendeCliente).consultaCEP(New consultaCEPRequest With {.cep = cep}))
        End Function
    End Class
End Namespace
