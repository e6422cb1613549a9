' Sale conditions exchanged with the WCF invoice service. As EnumMember values they travel by
' member name, so the names must match the service's contract.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization

Namespace WCF_FE
    <DataContract(Name:="CondicionVenta", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"), GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Enum CondicionVenta
        <EnumMember()>
        CONTADO = 0
        <EnumMember()>
        CREDITO = 1
        <EnumMember()>
        APARTADO = 2
        <EnumMember()>
        OTROS = 3
    End Enum
End Namespace
