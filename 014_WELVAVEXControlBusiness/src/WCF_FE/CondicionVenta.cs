namespace WELVAVEX.ControlBusiness.WCF_FE {
    using System.Runtime.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="CondicionVenta", Namespace="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio")]
    public enum CondicionVenta : int {
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        CONTADO = 1,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        CREDITO = 2,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        CONSIGNACION = 3,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        APARTADO = 4,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        ARRENDAMIENTO_COMPRA = 5,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        ARRENDAMIENTO_FINANCIERA = 6,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        COBRO_TERCERO = 7,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        SERVICIOS_PRESTADOS_ESTADO = 8,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        PAGO_SERVICIOS_PRESTADO_ESTADO = 9,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        OTROS = 99,
    }
}
