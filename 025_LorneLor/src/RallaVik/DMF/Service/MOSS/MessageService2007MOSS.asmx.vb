Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports RallaVik.DMF.ServiceTypes


Namespace RallaVik.DMF.Service.MOSS
    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol


    End Class

End Namespace
