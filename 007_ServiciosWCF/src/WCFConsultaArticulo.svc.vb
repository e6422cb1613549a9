' Publishes catalogue lookups and edits as WCF operations, covering articles, article images,
' suggested articles, news, companies, branches and general parameters. Every call builds a fresh
' TCatalogo and returns its result unchanged, so nothing is shared between calls and they may come
' in any order. Most operations pass the connection name pConexion through; the Inicial variants
' and Sucursal_List work without it. Setting AspNetCompatibilityRequirements to Required means the
' host can activate the service only with ASP.NET compatibility mode enabled.
Imports System.ServiceModel.Activation
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' Article lookup service: each operation goes to the TCatalogo method that does its work.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFConsultaArticulo
    Implements IWCFConsultaArticulo

    ''' <summary>
    ''' Empty contract operation; calling it does nothing.
    ''' </summary>
    Public Sub DoWork() Implements IWCFConsultaArticulo.DoWork
    End Sub

    ''' <summary>
    ''' Returns a single article by company and article id, as a record rather than a DataSet.
    ''' </summary>
    Public Function Articulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As TRegArticulo Implements IWCFConsultaArticulo.Articulo_ListKey
        Return New TCatalogo().Articulo_ListKey(pConexion, pEmp_Id, pArticulo_Id)
    End Function

    Public Function Articulo_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFConsultaArticulo.Articulo_List
        Return New TCatalogo().Articulo_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The image operations are named in the singular, while the TCatalogo methods they call are
    ''' the Articulo_Imagenes_* ones. The string returned is whatever that method reports.
    ''' </summary>
    Public Function Articulo_Imagen_Insert(ByVal pConexion As String, ByVal pDatos As TRegArticuloImagen) As String Implements IWCFConsultaArticulo.Articulo_Imagen_Insert
        Return New TCatalogo().Articulo_Imagenes_Insert(pConexion, pDatos)
    End Function

    Public Function Articulo_Imagen_Update(ByVal pConexion As String, ByVal pDatos As TRegArticuloImagen) As String Implements IWCFConsultaArticulo.Articulo_Imagen_Update
        Return New TCatalogo().Articulo_Imagenes_Update(pConexion, pDatos)
    End Function

    ''' <summary>
    ''' An image is deleted by its path, while Articulo_Imagen_ListKey finds one by its numeric
    ''' pImagen_Id.
    ''' </summary>
    Public Function Articulo_Imagen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pImagen_Path As String) As String Implements IWCFConsultaArticulo.Articulo_Imagen_Delete
        Return New TCatalogo().Articulo_Imagenes_Delete(pConexion, pEmp_Id, pArticulo_Id, pImagen_Path)
    End Function

    Public Function Articulo_Imagen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pImagen_Id As Long) As TRegArticuloImagen Implements IWCFConsultaArticulo.Articulo_Imagen_ListKey
        Return New TCatalogo().Articulo_Imagenes_ListKey(pConexion, pEmp_Id, pArticulo_Id, pImagen_Id)
    End Function

    Public Function Articulo_Imagen_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFConsultaArticulo.Articulo_Imagen_List
        Return New TCatalogo().Articulo_Imagenes_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' The new main image is named by pNombreImagen and passed unchanged to
    ''' Actualizar_Imagen_Principal.
    ''' </summary>
    Public Function Articulo_Imagen_Actualizar_Principal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pNombreImagen As String) As String Implements IWCFConsultaArticulo.Articulo_Imagen_Actualizar_Principal
        Return New TCatalogo().Actualizar_Imagen_Principal(pConexion, pEmp_Id, pArticulo_Id, pNombreImagen)
    End Function

    ''' <summary>
    ''' Goes to Consultar_Articulo. Unlike the other article reads, it also takes a branch, pSuc_Id.
    ''' </summary>
    Public Function Articulo_Imagen_Consultar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As DataSet Implements IWCFConsultaArticulo.Articulo_Imagen_Consultar
        Return New TCatalogo().Consultar_Articulo(pConexion, pEmp_Id, pSuc_Id, pArticulo_Id)
    End Function

    ''' <summary>
    ''' Passes a filter along with the record, and TCatalogo receives both.
    ''' </summary>
    Public Function Articulo_Sugerido_Insert(pConexion As String, pDatos As TRegArticuloSugerido, pParam As ParamFilter) As String Implements IWCFConsultaArticulo.Articulo_Sugerido_Insert
        Return New TCatalogo().Articulo_Sugerido_Insert(pConexion, pDatos, pParam)
    End Function

    Public Function Articulo_Sugerido_Delete(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String, pArticulo_Sugerido As String) As String Implements IWCFConsultaArticulo.Articulo_Sugerido_Delete
        Return New TCatalogo().Articulo_Sugerido_Delete(pConexion, pEmp_Id, pArticulo_Id, pArticulo_Sugerido)
    End Function

    Public Function Articulo_Sugerido_List(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFConsultaArticulo.Articulo_Sugerido_List
        Return New TCatalogo().Articulo_Sugerido_List(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Works without pConexion, through Empresa_List_Sin_Usuario. Sucursal_List_Inicial does the
    ''' same for branches.
    ''' </summary>
    Public Function Empresa_List_Inicial(ByVal pParam As ParamFilter) As DataSet Implements IWCFConsultaArticulo.Empresa_List_Inicial
        Return New TCatalogo().Empresa_List_Sin_Usuario(pParam)
    End Function

    ''' <summary>
    ''' Scoped by a user record instead of a connection name, and returns typed TRegSucursal records
    ''' rather than a DataSet.
    ''' </summary>
    Public Function Sucursal_List(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal) Implements IWCFConsultaArticulo.Sucursal_List
        Return New TCatalogo().Sucursal_List_ALL(pUsuario, pParam)
    End Function

    Public Function Sucursal_List_Inicial(ByVal pParam As ParamFilter) As DataSet Implements IWCFConsultaArticulo.Sucursal_List_Inicial
        Return New TCatalogo().Sucursal_ListSucCEDI_Inicial(pParam)
    End Function

    Public Function Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As TRegSucursal Implements IWCFConsultaArticulo.Sucursal_ListKey
        Return New TCatalogo().Sucursal_ListKey(pConexion, pEmp_Id, pSuc_Id)
    End Function

    Public Function ParametroGeneral_List(ByVal pConexion As String) As TRegParamGenerales Implements IWCFConsultaArticulo.ParametroGeneral_List
        Return New TCatalogo().ParametroGeneral_List(pConexion)
    End Function

    ''' <summary>
    ''' Variant of ParametroGeneral_List that takes no connection name.
    ''' </summary>
    Public Function ParametroGeneral_List_Inicial() As TRegParamGenerales Implements IWCFConsultaArticulo.ParametroGeneral_List_Inicial
        Return New TCatalogo().ParametroGeneral_List_Inicial()
    End Function

    ''' <summary>
    ''' The whole DataSet goes to Noticias_Salvar_Localizacion in one call.
    ''' </summary>
    Public Function Noticias_Salvar_Localizaciones(ByVal pConexion As String, ByVal pData As DataSet) As String Implements IWCFConsultaArticulo.Noticias_Salvar_Localizaciones
        Return New TCatalogo().Noticias_Salvar_Localizacion(pConexion, pData)
    End Function

    Public Function Noticias_Obtener_Localizacion(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegNoticiaSucursal) Implements IWCFConsultaArticulo.Noticias_Obtener_Localizacion
        Return New TCatalogo().Noticias_Obtener_Localizacion(pConexion, pParam)
    End Function

    ''' <summary>
    ''' Reads a news item by an Integer id, while Noticias_Delete takes the id as a Long.
    ''' </summary>
    Public Function Noticias_ListKey(ByVal pConexion As String, pEmp_id As Integer, pNoticia_id As Integer) As TRegNoticias Implements IWCFConsultaArticulo.Noticias_ListKey
        Return New TCatalogo().Noticias_ListKey(pConexion, pEmp_id, pNoticia_id)
    End Function

    Public Function Noticias_Insert(pConexion As String, ByVal pDatos As TRegNoticias) As String Implements IWCFConsultaArticulo.Noticias_Insert
        Return New TCatalogo().Noticias_Insert(pConexion, pDatos)
    End Function

    Public Function Noticias_Update(pConexion As String, ByVal pDatos As TRegNoticias) As String Implements IWCFConsultaArticulo.Noticias_Update
        Return New TCatalogo().Noticias_Update(pConexion, pDatos)
    End Function

    Public Function Noticias_Delete(pConexion As String, ByVal pEmp_id As Integer, ByVal pNoticias_id As Long) As String Implements IWCFConsultaArticulo.Noticias_Delete
        Return New TCatalogo().Noticias_Delete(pConexion, pEmp_id, pNoticias_id)
    End Function

    ''' <summary>
    ''' Goes to Noticias_Lista and returns typed records rather than a DataSet.
    ''' </summary>
    Public Function Noticias_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNoticias) Implements IWCFConsultaArticulo.Noticias_List
        Return New TCatalogo().Noticias_Lista(pConexion, pParam)
    End Function

End Class
