namespace TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4 {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
    public enum UnitSystem {
        #pragma warning disable 1591        
        metric,
        
        imperial,
        
        us,
        #pragma warning restore 1591
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
    public enum UserScope {
        #pragma warning disable 1591        
        Tree,
        
        Local,
        #pragma warning restore 1591
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://eRoutes.info/webservices/DraraRenService-v4/", ConfigurationName="DraraRenWebServiceV4.DraraRenService_v4_0")]
    public interface DraraRenService_v4_0 {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://eRoutes.info/webservices/DraraRenService/getProjectSettings", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.permissionDeniedFault), Action="http://eRoutes.info/webservices/DraraRenService/getProjectSettings", Name="permissionDeniedFault", Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
        [System.ServiceModel.FaultContractAttribute(typeof(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.invalidArgumentsFault), Action="http://eRoutes.info/webservices/DraraRenService/getProjectSettings", Name="invalidArgumentsFault", Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
        [System.ServiceModel.FaultContractAttribute(typeof(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.tooMuchDataFault), Action="http://eRoutes.info/webservices/DraraRenService/getProjectSettings", Name="tooMuchDataFault", Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.getProjectSettingsResponse getProjectSettings(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.getProjectSettingsRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://eRoutes.info/webservices/DraraRenService/getProjectSetting", ReplyAction="*")]
        [System.ServiceModel.FaultContractAttribute(typeof(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.permissionDeniedFault), Action="http://eRoutes.info/webservices/DraraRenService/getProjectSetting", Name="permissionDeniedFault", Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
        [System.ServiceModel.FaultContractAttribute(typeof(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.invalidArgumentsFault), Action="http://eRoutes.info/webservices/DraraRenService/getProjectSetting", Name="invalidArgumentsFault", Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
        [System.ServiceModel.FaultContractAttribute(typeof(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.tooMuchDataFault), Action="http://eRoutes.info/webservices/DraraRenService/getProjectSetting", Name="tooMuchDataFault", Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.getProjectSettingResponse getProjectSetting(TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4.getProjectSettingRequest request);
    }
}
