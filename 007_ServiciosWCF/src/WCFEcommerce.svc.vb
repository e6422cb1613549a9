' Publishes the IWCFEcommerce contract as a WCF service. Each operation creates a new
' WELVAVEX.ControlBussness.TEcommerce, forwards its arguments and returns the result unchanged.
' Read operations take a caller-supplied connection string along with company and branch ids. The
' *_InsertaLDCOM operations take a company id with a list of records, or only a list for
' companies, and relay a string result. The class has no fields, so calls share no state here and
' need no particular order.
Imports WELVAVEX.ControlBussness
''' <summary>
''' With Required, the hosting site must enable ASP.NET compatibility (aspNetCompatibilityEnabled on
''' serviceHostingEnvironment), or WCF refuses to activate the service. In return, each call runs
''' inside the ASP.NET pipeline with HttpContext available to the code it calls.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)> _
Public Class WCFEcommerce
    Implements IWCFEcommerce

    ''' <summary>
    ''' Satisfies the contract member without doing any work; Return in a Sub simply exits.
    ''' </summary>
    Public Sub DoWork() Implements IWCFEcommerce.DoWork
        Return
    End Sub

    ''' <summary>
    ''' The contract name differs from the TEcommerce method it calls (Sucursal_ListaSuc_App), so
    ''' renaming either side must keep this mapping. It returns a single TRegEcoSucursal, not a
    ''' list.
    ''' </summary>
    Public Function Sucursal_Lista_App(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As WELVAVEX.AccesoTablas.TRegEcoSucursal Implements IWCFEcommerce.Sucursal_Lista_App
        ' A fresh TEcommerce per call means no state carries over between requests. Nothing here
        ' catches exceptions, so any error from TEcommerce surfaces to the client as a WCF fault.
        Dim Func As New WELVAVEX.ControlBussness.TEcommerce
        Return Func.Sucursal_ListaSuc_App(pConexion, pEmpresa, pSucursal)
    End Function

    Function Consultar_Url_App(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As String Implements IWCFEcommerce.Consultar_Url_App
        ' The empty-string start value is always overwritten, so if TEcommerce returns Nothing the
        ' client receives null rather than an empty string.
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Consultar_Url_App(pConexion, pEmp_Id, pSuc_Id)
        Return Resultado
    End Function

    ''' <summary>
    ''' The payment record is looked up by three keys together: company, pCC_Id and a Long order id.
    ''' Obtener_Venta_Datos_Pago below reaches the same record type through a single sale id
    ''' instead.
    ''' </summary>
    Public Function Venta_Datos_Pago(pConexion As String, ByVal pEmp_id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_id As Long) As WELVAVEX.AccesoTablas.TRegEcoVentaPago Implements IWCFEcommerce.Venta_Datos_Pago
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Return _Func.Venta_Datos_Pago(pConexion, pEmp_id, pCC_Id, pOrden_id)
    End Function

    ''' <summary>
    ''' Needs only the sale id and connection string; no company id is passed, so any scoping by
    ''' company is left to TEcommerce.
    ''' </summary>
    Public Function Obtener_Venta_Datos_Pago(pConexion As String, ByVal pVenta_id As Long) As WELVAVEX.AccesoTablas.TRegEcoVentaPago Implements IWCFEcommerce.Obtener_Venta_Datos_Pago
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Return _Func.Obtener_Venta_Datos_Pago(pConexion, pVenta_id)
    End Function

    ''' <summary>
    ''' Always returns True without creating TEcommerce or opening a connection. A True reply
    ''' therefore shows only that the endpoint answers, not that the database is reachable.
    ''' </summary>
    Function Ecommerce_Eco() As Boolean Implements IWCFEcommerce.Ecommerce_Eco
        Return True
    End Function

    Public Function ListaArticuloxSucursal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo) Implements IWCFEcommerce.ListaArticuloxSucursal
        ' Starts as Nothing and takes whatever TEcommerce returns, so callers must handle both a
        ' null list and an empty one.
        Dim Resultado As List(Of WELVAVEX.AccesoTablas.TRegEcoArticulo) = Nothing
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ListaArticuloxSucursal(pConexion, pEmp_Id, pSuc_Id)
        Return Resultado
    End Function

    ''' <summary>
    ''' Unlike the read operations, the bulk-insert operations receive no connection string;
    ''' TEcommerce decides where the rows go. The returned string is passed through as produced,
    ''' with no interpretation here.
    ''' </summary>
    Public Function Articulo_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticulo As List(Of WELVAVEX.AccesoTablas.TRegArticulo)) As String Implements IWCFEcommerce.Articulo_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Articulo_InsertaLDCOM(pEmp_Id, pListaArticulo)
        Return Resultado
    End Function

    ''' <summary>
    ''' This is the only insert that takes no company id, because the company records themselves are
    ''' the payload.
    ''' </summary>
    Public Function Empresa_InsertaLDCOM(ByVal pListaEmpresa As List(Of WELVAVEX.AccesoTablas.TRegEmpresa)) As String Implements IWCFEcommerce.Empresa_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Empresa_InsertaLDCOM(pListaEmpresa)
        Return Resultado
    End Function

    Public Function Nivel1_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel1 As List(Of WELVAVEX.AccesoTablas.TRegNivel1)) As String Implements IWCFEcommerce.Nivel1_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Nivel1_InsertaLDCOM(pEmp_Id, pListaNivel1)
        Return Resultado
    End Function

    Public Function Nivel2_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel2 As List(Of WELVAVEX.AccesoTablas.TRegNivel2)) As String Implements IWCFEcommerce.Nivel2_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Nivel2_InsertaLDCOM(pEmp_Id, pListaNivel2)
        Return Resultado
    End Function

    Public Function Nivel3_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel3 As List(Of WELVAVEX.AccesoTablas.TRegNivel3)) As String Implements IWCFEcommerce.Nivel3_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Nivel3_InsertaLDCOM(pEmp_Id, pListaNivel3)
        Return Resultado
    End Function

    Public Function Sucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSucursal As List(Of WELVAVEX.AccesoTablas.TRegSucursal)) As String Implements IWCFEcommerce.Sucursal_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Sucursal_InsertaLDCOM(pEmp_Id, pListaSucursal)
        Return Resultado
    End Function

    Public Function Marca_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaMarca As List(Of WELVAVEX.AccesoTablas.TRegMarca)) As String Implements IWCFEcommerce.Marca_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Marca_InsertaLDCOM(pEmp_Id, pListaMarca)
        Return Resultado
    End Function

    Public Function Casa_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCasa As List(Of WELVAVEX.AccesoTablas.TRegCasa)) As String Implements IWCFEcommerce.Casa_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Casa_InsertaLDCOM(pEmp_Id, pListaCasa)
        Return Resultado
    End Function

    Public Function Depto_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaDepto As List(Of WELVAVEX.AccesoTablas.TRegDepartamento)) As String Implements IWCFEcommerce.Depto_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.Depto_InsertaLDCOM(pEmp_Id, pListaDepto)
        Return Resultado
    End Function

    ''' <summary>
    ''' The contract name is shorter than the method it calls (CategoriaArticulo_InsertaLDCOM), so a
    ''' search by contract name will not find the business method.
    ''' </summary>
    Public Function Categoria_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCategoriaArt As List(Of WELVAVEX.AccesoTablas.TRegCategoriaArticulo)) As String Implements IWCFEcommerce.Categoria_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.CategoriaArticulo_InsertaLDCOM(pEmp_Id, pListaCategoriaArt)
        Return Resultado
    End Function

    ''' <summary>
    ''' Maps to SubCategoriaArticulo_InsertaLDCOM, with the same naming mismatch as the category
    ''' insert above.
    ''' </summary>
    Public Function SubCategoria_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSubCategoriaArt As List(Of WELVAVEX.AccesoTablas.TRegSubCategoriaArt)) As String Implements IWCFEcommerce.SubCategoria_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.SubCategoriaArticulo_InsertaLDCOM(pEmp_Id, pListaSubCategoriaArt)
        Return Resultado
    End Function

    Public Function ArticuloCaracteristicas_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCaracteristicaArticulo As List(Of WELVAVEX.AccesoTablas.TRegArticuloCaracteristicas)) As String Implements IWCFEcommerce.ArticuloCaracteristicas_InsertaLDCOM
        Dim Resultado As String = ""

        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ArticuloCaracteristicas_InsertaLDCOM(pEmp_Id, pListaCaracteristicaArticulo)
        Return Resultado
    End Function

    Public Function ArticuloPregFrecuentes_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloPregFrecuentes As List(Of WELVAVEX.AccesoTablas.TRegArticuloPregFrecuentes)) As String Implements IWCFEcommerce.ArticuloPregFrecuentes_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ArticuloPregFrecuentes_InsertaLDCOM(pEmp_Id, pListaArticuloPregFrecuentes)
        Return Resultado
    End Function

    ''' <summary>
    ''' Forwards to ArticuloImagenes_InsertaLDCOM, which is plural on the business side but singular
    ''' in the contract.
    ''' </summary>
    Public Function ArticuloImagen_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloImagen As List(Of WELVAVEX.AccesoTablas.TRegArticuloImagen)) As String Implements IWCFEcommerce.ArticuloImagen_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ArticuloImagenes_InsertaLDCOM(pEmp_Id, pListaArticuloImagen)
        Return Resultado
    End Function

    Public Function ArticuloSugerido_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloSugerido As List(Of WELVAVEX.AccesoTablas.TRegArticuloSugerido)) As String Implements IWCFEcommerce.ArticuloSugerido_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ArticuloSugerido_InsertaLDCOM(pEmp_Id, pListaArticuloSugerido)
        Return Resultado
    End Function

    ''' <summary>
    ''' Takes TRegArticuloXSucursal records for writing, while ListaArticuloxSucursal above returns
    ''' the different type TRegEcoArticulo for reading.
    ''' </summary>
    Public Function ArticuloXSucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticuloXSucursal As List(Of WELVAVEX.AccesoTablas.TRegArticuloXSucursal)) As String Implements IWCFEcommerce.ArticuloXSucursal_InsertaLDCOM
        Dim Resultado As String = ""
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ArticuloXSucursal_InsertaLDCOM(pEmp_Id, pListaArticuloXSucursal)
        Return Resultado
    End Function

    ''' <summary>
    ''' Forwards to ArticuloSugerido_ListAll, whose spelling differs from the contract name. It
    ''' takes no connection string, unlike the other read operations, so the data source is chosen
    ''' inside TEcommerce.
    ''' </summary>
    Public Function ArticuloSugerido_ListaAll(ByVal pEmp_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido) Implements IWCFEcommerce.ArticuloSugerido_ListaAll
        ' As with the branch article list, the client may receive either Nothing or a list,
        ' exactly as TEcommerce returns it.
        Dim Resultado As List(Of WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido) = Nothing
        Dim _Func As New WELVAVEX.ControlBussness.TEcommerce
        Resultado = _Func.ArticuloSugerido_ListAll(pEmp_Id)
        Return Resultado
    End Function


End Class
