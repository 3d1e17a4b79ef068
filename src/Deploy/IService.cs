namespace FenveZa {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="IService")]
    public interface IService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService/UpdateTime", ReplyAction="http://tempuri.org/IService/UpdateTimeResponse")]
        System.DateTime UpdateTime(string customerName, string moduleName, string itemName);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService/GetProgram", ReplyAction="http://tempuri.org/IService/GetProgramResponse")]
        byte[] GetProgram(string customerName, string moduleName, string programName);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService/GetView", ReplyAction="http://tempuri.org/IService/GetViewResponse")]
        byte[] GetView(string customerName, string moduleName, string viewName);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService/GetFramework", ReplyAction="http://tempuri.org/IService/GetFrameworkResponse")]
        byte[] GetFramework(string customerName);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IService/GetFile", ReplyAction="http://tempuri.org/IService/GetFileResponse")]
        byte[] GetFile(string customerName, string filePath);
    }
}
