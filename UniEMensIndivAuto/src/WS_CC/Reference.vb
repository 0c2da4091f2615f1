' Declares a remote service contract for contribution characteristics, registry checks and control
' files, along with the data types its messages carry and a client that calls it.
' ICaratteristicheContributive gives each operation its SOAP action and a typed fault,
' CaratteristicheContributiveFaultException. The enums and data-contract classes all share one XML
' namespace, so DataContractSerializer can match their elements to the service's schema.
' CaratteristicheContributiveClient inherits ClientBase, reads its binding and address from a
' named configuration endpoint, and passes each call to the channel unchanged. Every call is a
' synchronous round trip. The client exposes six of the thirteen contract operations; the others
' can only be reached through the channel.
Option Strict Off
Option Explicit On

Imports System

Namespace WS_CC
    
    ''' <summary>
    ''' ConfigurationName is the contract name that a client endpoint in the application config must
    ''' reference. Each Action is built from the contract namespace, the interface name and the
    ''' operation name. ReplyAction adds "Response" to that, and each fault action adds the fault
    ''' type name plus "Fault". The service must use the same strings, or the reply will not be
    ''' matched to its request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://dto.ws.web.servaldma.inpdap.it/servaldma/", ConfigurationName:="WS_CC.ICaratteristicheContributive")>  _
    Public Interface ICaratteristicheContributive
        
        ''' <summary>
        ''' Sends the positions in CCPubblicoRequest.Aziende and returns one response object for the
        ''' whole batch. Some failures come back as data in ErrorCode and ErrorDescription. A fault
        ''' shaped by the fault contract instead reaches the caller as FaultException(Of
        ''' CaratteristicheContributiveFaultException), so callers need to handle both paths.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributivePosPA", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributivePosPAResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributivePosPACaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetCaratteristicheContributivePosPA(ByVal input As CCPubblicoRequest) As CCPubblicoResponse
        
        ''' <summary>
        ''' Batch lookup in which each CaratteristicheContributiveData item pairs a Matricola with
        ''' an AnnoMeseGiorno and a Source. The results come back together in carContrUniEmensList
        ''' rather than one reply per item.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributiveList", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributiveListResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributiveListCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetCaratteristicheContributiveList(ByVal request As GetCaratteristicheContributiveRequest) As GetCaratteristicheContributiveResponse
        
        ''' <summary>
        ''' Returns the same response type as the list call, but for a single key passed as three
        ''' separate parameters. The trailing empty string joined onto the fault action leaves the
        ''' action value unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributiveSingle", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributiveSingleResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributiveSingleCaratteristicheContributiveFaultExceptionFault"& _ 
            "", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetCaratteristicheContributiveSingle(ByVal Matricola As String, ByVal AnnoMeseGiorno As Integer, ByVal source As Source) As GetCaratteristicheContributiveResponse
        
        ''' <summary>
        ''' Takes the same three-part key as GetCaratteristicheContributiveSingle: a Matricola
        ''' string, an Integer AnnoMeseGiorno and a Source that chooses between SQL and DB2. It is
        ''' declared on the contract only and has no wrapper on the client class.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetUn"& _ 
            "itaOperative", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetUn"& _ 
            "itaOperativeResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetUn"& _ 
            "itaOperativeCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetUnitaOperative(ByVal Matricola As String, ByVal AnnoMeseGiorno As Integer, ByVal source As Source) As GetUnitaOperativeResponse
        
        ''' <summary>
        ''' The DataSet is serialized into the request, so the service never changes the caller's
        ''' instance directly. Anything the service adds or alters reaches the caller only through
        ''' the returned DataSet.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/CarCo"& _ 
            "ntrPosSportSpett", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/CarCo"& _ 
            "ntrPosSportSpettResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/CarCo"& _ 
            "ntrPosSportSpettCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function CarContrPosSportSpett(ByVal ds As System.Data.DataSet) As System.Data.DataSet
        
        ''' <summary>
        ''' Takes an Azienda array and a validation-error description string. It has no client
        ''' wrapper; the program goes through VerificaAnagraficaExINPDAP2 instead.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Verif"& _ 
            "icaAnagraficaExINPDAP", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Verif"& _ 
            "icaAnagraficaExINPDAPResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Verif"& _ 
            "icaAnagraficaExINPDAPCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function VerificaAnagraficaExINPDAP(ByVal aziende() As Azienda, ByVal descrizioneErroreValidazione As String) As VerificaAnagraficaExINPDAPResult
        
        ''' <summary>
        ''' Adds ricostruzioneCarriera as the first parameter and uses Azienda1 items in place of
        ''' Azienda. The wire element names come from these parameter names, so renaming a parameter
        ''' would stop the service from recognising the argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Verif"& _ 
            "icaAnagraficaExINPDAP2", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Verif"& _ 
            "icaAnagraficaExINPDAP2Response"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Verif"& _ 
            "icaAnagraficaExINPDAP2CaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function VerificaAnagraficaExINPDAP2(ByVal ricostruzioneCarriera As String, ByVal aziende() As Azienda1, ByVal descrizioneErroreValidazione As String) As VerificaAnagraficaExINPDAPResult
        
        ''' <summary>
        ''' Because of the Out attribute, TimeStampRichiesta becomes an output-only part of the
        ''' reply. Whatever value the caller stores in it beforehand is not sent, and it is
        ''' overwritten with the service's value when the reply arrives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/CarCo"& _ 
            "ntrPosDMAG", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/CarCo"& _ 
            "ntrPosDMAGResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/CarCo"& _ 
            "ntrPosDMAGCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function CarContrPosDMAG(<System.Runtime.InteropServices.Out()> ByRef TimeStampRichiesta As Date, ByVal ds As System.Data.DataSet) As System.Data.DataSet
        
        ''' <summary>
        ''' A request/response pair separate from GetCaratteristicheContributiveList, with its own
        ''' message types. It is declared on the contract only and has no client wrapper.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributive2", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributive2Response"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCa"& _ 
            "ratteristicheContributive2CaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetCaratteristicheContributive2(ByVal request As GetCaratteristicheContributiveRequest2) As GetCaratteristicheContributiveResponse2
        
        ''' <summary>
        ''' Sends a collection, a version, the sender's fiscal code and the file-name/hash pairs in
        ''' HashList. The reply carries the outcome in ErrorCode plus the Checkpoints flag string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Integ"& _ 
            "ritaControlli", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Integ"& _ 
            "ritaControlliResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/Integ"& _ 
            "ritaControlliCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function IntegritaControlli(ByVal request As IntegritaControlliRequest) As IntegritaControlliResponse
        
        ''' <summary>
        ''' ByRef without Out makes the request an in/out parameter. It is sent with the call and
        ''' then replaced from the reply, so after the call the caller's variable may refer to a
        ''' different ComponentRequest object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCo"& _ 
            "mponents", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCo"& _ 
            "mponentsResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCo"& _ 
            "mponentsCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetComponents(ByRef request As ComponentRequest) As ComponentResponse
        
        ''' <summary>
        ''' Both arguments are plain strings: a collection name and a checksum supplied by the
        ''' caller. No format is enforced on this side, and the operation has no client wrapper.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCo"& _ 
            "ntrolli", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCo"& _ 
            "ntrolliResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetCo"& _ 
            "ntrolliCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetControlli(ByVal collezione As String, ByVal existingFileCheckSum As String) As DownloadResponse
        
        ''' <summary>
        ''' Declared on the contract only. Calling it requires going through the channel, because
        ''' CaratteristicheContributiveClient does not expose it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetNe"& _ 
            "wsAvvisi", ReplyAction:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetNe"& _ 
            "wsAvvisiResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(CaratteristicheContributiveFaultException), Action:="http://dto.ws.web.servaldma.inpdap.it/servaldma/ICaratteristicheContributive/GetNe"& _ 
            "wsAvvisiCaratteristicheContributiveFaultExceptionFault", Name:="CaratteristicheContributiveFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
        Function GetNewsAvvisi(ByVal request As NewsAvvisiRequest) As NewsAvvisiResponse
        
    End Interface
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ReturnType", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Public Enum ReturnType
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        OK = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BusinessError = 1
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ValidationError = 2
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SecurityError = 3
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EnvironmentalError = 4
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        UnhandledException = 5
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Severity", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Public Enum Severity
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Low = 0
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Source", [Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Public Enum Source
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SQL = 0
        
        '''<remarks/>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DB2 = 1
    End Enum
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class IntegritaControlliRequest
        ''' <summary>
        ''' Collection name, sent as a plain string; no value is checked on this side.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Collezione As String
        ''' <summary>
        ''' Version string sent together with the collection name.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Versione As String
        ''' <summary>
        ''' Fiscal code of the person sending the request.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property CFPersonaMittente As String
        ''' <summary>
        ''' When HashList is Nothing it is written as a nil element, while an empty array is written
        ''' as an empty element. The service may treat these two cases differently.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property HashList As HashInfo()
    End Class
    
    ''' <summary>
    ''' Checkpoints is the flag string HashData keeps ("1" at position 0, 1, 2 turns on CaratteristicheContributive,
    ''' ControlliEstesi, Zippatura); Nothing when the check is disabled centrally.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class IntegritaControlliResponse
        ''' <summary>
        ''' DataContractSerializer does not run constructors, and this member is not marked
        ''' IsRequired. A reply that omits ErrorCode therefore leaves it at 0, which is
        ''' ReturnType.OK. Values 1 to 5 stand for business, validation, security, environmental and
        ''' unhandled failures.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property ErrorCode As ReturnType
        ''' <summary>
        ''' Text sent alongside ErrorCode; it is a plain string and may be Nothing when the element
        ''' is absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property ErrorDescription As String
        ''' <summary>
        ''' The service can send Nothing here, so callers must test for Nothing before reading
        ''' individual characters.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Checkpoints As String
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class HashInfo
        ''' <summary>
        ''' File name that the hash in FileHash belongs to.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property FileName As String
        ''' <summary>
        ''' Hash carried as a string; its algorithm and encoding are not defined on this side.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property FileHash As String
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class GetCaratteristicheContributiveRequest
        ''' <summary>
        ''' Each element produces its own lookup. An empty or Nothing array still makes one round
        ''' trip to the service.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property caratteristicheContributiveDataList As CaratteristicheContributiveData()
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class CaratteristicheContributiveData
        ''' <summary>
        ''' Key of the record being looked up, as a string.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Matricola As String
        ''' <summary>
        ''' Date of the lookup as an Integer; no range is checked on this side.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property AnnoMeseGiorno As Integer
        ''' <summary>
        ''' Chooses the back end the service reads from: SQL is 0 and DB2 is 1. Because 0 is the
        ''' default, a Source left unset sends SQL.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Source As Source
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class GetCaratteristicheContributiveResponse
        ''' <summary>
        ''' Array of results for the requested keys. It may be Nothing when the reply omits the
        ''' element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property carContrUniEmensList As CarContrUniEmens()
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class CarContrUniEmens
        ''' <summary>
        ''' Every field except Decorrenza and DataRichiesta is a string, so codes and dates arrive
        ''' exactly as the service formats them, without any parsing here.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Matricola As String
        ''' <summary>
        ''' Year-month of the record as a string, unlike the Integer AnnoMeseGiorno used in the
        ''' request.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property AnnoMese As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property CSC As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property StringaCA As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property ISTAT As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property SedeZonale As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property SedeCompetente As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property TipoAccentramento As String
        ''' <summary>
        ''' Decorrenza is a Date. If the element is missing it keeps the default Date value, 1
        ''' January of year 1, rather than Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Decorrenza As Date
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property TipoCessazione As String
        ''' <summary>
        ''' DataCessazione is a string, unlike Decorrenza, so an empty or missing cessation date
        ''' shows up as an empty string or Nothing instead of a default date.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property DataCessazione As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property RaccUL As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property CodiceFiscaleAzienda As String
        ''' <summary>
        ''' Typed as Date, like Decorrenza, so a missing element also leaves the default Date value.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property DataRichiesta As Date
    End Class
    
    ''' <summary>
    ''' One public-administration position of the declaration (ListaPosPA/PosPA), as sent to
    ''' VerificaAnagraficaExINPDAP2 and, inside CCPubblicoRequest, to GetCaratteristicheContributivePosPA.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class Azienda1
        ''' <summary>
        ''' All four members are strings, so identifiers, progressives and AnnoMese are sent exactly
        ''' as they are set, with no check on this side.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property IdRiga As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property CFAzienda As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property PRGAZIENDA As String
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property AnnoMese As String
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class CCPubblicoRequest
        ''' <summary>
        ''' Holds the positions for one GetCaratteristicheContributivePosPA call; the whole array
        ''' goes out in a single request.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property Aziende As Azienda1()
    End Class
    
    ''' <summary>
    ''' CarContrPosPA holds one table of contribution characteristics per requested position; the PosPA
    ''' stylesheet merges it into the declaration.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class CCPubblicoResponse
        ''' <summary>
        ''' As with IntegritaControlliResponse, a missing element deserializes as 0, which is
        ''' ReturnType.OK.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property ErrorCode As ReturnType
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property ErrorDescription As String
        ''' <summary>
        ''' Arrives as a serialized DataSet, with its schema carried in the message, and is rebuilt
        ''' on the client side.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()> Public Property CarContrPosPA As System.Data.DataSet
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class CaratteristicheContributiveFaultException
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class Azienda
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class GetUnitaOperativeResponse
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class GetCaratteristicheContributiveRequest2
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class GetCaratteristicheContributiveResponse2
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class ComponentRequest
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class ComponentResponse
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class DownloadResponse
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class NewsAvvisiRequest
    End Class
    
    '''<remarks/>
    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/WCF_Uniemens.Entities")>  _
    Partial Public Class NewsAvvisiResponse
    End Class
    
    ''' <summary>
    ''' Client of the service; endpointConfigurationName names a client endpoint of the application config
    ''' (settings BindingWCF and BindingWCFDC). Only the operations the program calls are exposed.
    ''' </summary>
    Partial Public Class CaratteristicheContributiveClient
        Inherits System.ServiceModel.ClientBase(Of ICaratteristicheContributive)
        
        ''' <summary>
        ''' ClientBase looks up the endpoint with this name and contract when the client is
        ''' constructed. If no endpoint matches, an InvalidOperationException is thrown here, not at
        ''' the first call.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The first call through Channel opens the channel automatically. After a communication
        ''' failure the client is in the Faulted state and cannot be reused, so a new instance must
        ''' be created.
        ''' </summary>
        Public Function GetCaratteristicheContributivePosPA(ByVal input As CCPubblicoRequest) As CCPubblicoResponse
            Return MyBase.Channel.GetCaratteristicheContributivePosPA(input)
        End Function
        
        ''' <summary>
        ''' Forwards the batch unchanged; faults and communication exceptions reach the caller as
        ''' they are thrown.
        ''' </summary>
        Public Function GetCaratteristicheContributiveList(ByVal request As GetCaratteristicheContributiveRequest) As GetCaratteristicheContributiveResponse
            Return MyBase.Channel.GetCaratteristicheContributiveList(request)
        End Function
        
        ''' <summary>
        ''' Returns the DataSet rebuilt from the reply, not the ds the caller passed in.
        ''' </summary>
        Public Function CarContrPosSportSpett(ByVal ds As System.Data.DataSet) As System.Data.DataSet
            Return MyBase.Channel.CarContrPosSportSpett(ds)
        End Function
        
        ''' <summary>
        ''' Passes the arguments in the order the contract requires: ricostruzioneCarriera, then
        ''' aziende, then the description.
        ''' </summary>
        Public Function VerificaAnagraficaExINPDAP2(ByVal ricostruzioneCarriera As String, ByVal aziende() As Azienda1, ByVal descrizioneErroreValidazione As String) As VerificaAnagraficaExINPDAPResult
            Return MyBase.Channel.VerificaAnagraficaExINPDAP2(ricostruzioneCarriera, aziende, descrizioneErroreValidazione)
        End Function
        
        ''' <summary>
        ''' TimeStampRichiesta is passed ByRef to the channel, so the timestamp read from the reply
        ''' lands in the caller's variable.
        ''' </summary>
        Public Function CarContrPosDMAG(<System.Runtime.InteropServices.Out()> ByRef TimeStampRichiesta As Date, ByVal ds As System.Data.DataSet) As System.Data.DataSet
            Return MyBase.Channel.CarContrPosDMAG(TimeStampRichiesta, ds)
        End Function
        
        ''' <summary>
        ''' The only wrapper whose reply carries the Checkpoints flags; a Nothing value there must
        ''' be handled by the caller.
        ''' </summary>
        Public Function IntegritaControlli(ByVal request As IntegritaControlliRequest) As IntegritaControlliResponse
            Return MyBase.Channel.IntegritaControlli(request)
        End Function
    End Class
End Namespace
