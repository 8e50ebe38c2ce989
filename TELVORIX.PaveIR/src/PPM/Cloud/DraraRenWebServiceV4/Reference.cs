namespace TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4 {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
    public enum LocatableSubtype {
        
        batch,
        
        drum,
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://eRoutes.info/webservices/schema/Common-v9/")]
    public enum LocatableType {
        
        plant,
        
        paver,
        
        loader,
        
        crusher,
    }
}
