' Turns store requests into operations on table classes that all run on the connection held by
' _Transaccion. A typical call goes from the caller's key through ValidarConexion, into a new
' table object built on _Transaccion.Conexion, through that object's Col, Param or arguments, and
' back out as a string, record, list, DataSet, number or Boolean once the connection is closed.
' Crea_Orden_Compra is the method that spans several tables: it opens a transaction, writes the
' sale, builds a delivery order through CrearOrdenExpress, clears the cart and then commits or
' rolls back as one unit. The InsertaLDCOM import methods and ArticuloSugerido_ListAll skip the
' key check and use the connection in whatever state they find it. Because these methods share the
' one _Transaccion connection and close it before they return, two calls running at the same time
' on one instance would use and close the same connection.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Ecommerce
''' <summary>
''' Business facade for the online store. Every public method follows the same shape: it checks the
''' connection key with ValidarConexion, runs one table class on _Transaccion.Conexion, closes that
''' connection, and reports the outcome as a string, record or list rather than by throwing.
''' </summary>
Public Class TEcommerce
    Inherits TControlBusiness

    ''' <summary>
    ''' Registers this facade with the base class under GalvoVel.Ecommerce.
    ''' </summary>
    Public Sub New()
        ' Only the base constructor runs here. Table objects are created inside each method on
        ' _Transaccion.Conexion, so the facade keeps no catalogue, cart or sale data between
        ' calls.
        MyBase.New(GalvoVel.Ecommerce)
    End Sub

#Region "ECO_CATEGORIA_ARTICULO"
#Region "INSERT_ECO_CATEGORIA_ARTICULO"
    ''' <summary>
    ''' Returns "ID:" plus the new Categoria_Id on success (for example "ID:42"), the table's
    ''' MSG_Error on failure, or "Conexion invalid!" for a rejected key. Callers tell success from
    ''' failure by the "ID:" prefix. The other Insert methods in this class use the same form unless
    ''' noted.
    ''' </summary>
    Public Function EcoCategoriaArticulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoCategoriaArticulo) As String
        ' Every path below overwrites this value, so the empty start reaches the caller only if
        ' MSG_Error is itself empty after a failed Insert.
        Dim _Error As String = ""
        ' When the key is rejected, no table object is created, and the method drops straight to
        ' the rejection text and the Close.
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo
            ' The table object works on the connection owned by _Transaccion rather than opening
            ' its own. That is why this method, not the table, closes that connection at the end.
            _TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            ' Assigning pDatos to Col hands the caller's record to the table as it is. No field is
            ' defaulted, checked or merged here before Insert runs.
            _TEcoCategoriaArticulo.Col = pDatos
            ' Insert signals failure through its Boolean and leaves the reason in MSG_Error
            ' instead of throwing, so on the failure path the result text is read back from the
            ' table object.
            If Not _TEcoCategoriaArticulo.Insert Then
                _Error = _TEcoCategoriaArticulo.MSG_Error
            Else
                ' Col is read after Insert returns, so the id is whatever Categoria_Id holds at
                ' that point. An id of 42 becomes "ID:42", and a caller removes the
                ' three-character prefix "ID:" to get 42 back.
                _Error = "ID:" & _TEcoCategoriaArticulo.Col.Categoria_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        ' Close runs whether or not the key was accepted, so every call leaves the connection
        ' closed.
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_CATEGORIA_ARTICULO"
    ''' <summary>
    ''' Returns an empty string on success, otherwise MSG_Error or "Conexion invalid!". The other
    ''' Update and Delete methods use the same form.
    ''' </summary>
    Public Function EcoCategoriaArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoCategoriaArticulo) As String
        ' Only the failure branches below assign this value, so it stays empty on success. For
        ' Update, an empty return is the success signal.
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo
            _TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            ' Modify sees the caller's record exactly as it was sent. Nothing is loaded from the
            ' table first, so any field left unset in pDatos reaches Modify with whatever value it
            ' holds.
            _TEcoCategoriaArticulo.Col = pDatos
            ' Modify takes no arguments, so whatever identifies the row to change has to travel
            ' inside pDatos. Its failure text becomes the result.
            If Not _TEcoCategoriaArticulo.Modify() Then
                _Error = _TEcoCategoriaArticulo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_CATEGORIA_ARTICULO"
    ''' <summary>
    ''' Deletes by company and Categoria_Id. The two ids are set on a new Col one at a time, so a
    ''' caller needs no loaded record in order to delete.
    ''' </summary>
    Public Function EcoCategoriaArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo
            _TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            ' Only the two key fields are set. Every other field of Col keeps the value the new
            ' table object started with, so Remove receives nothing else from the caller.
            _TEcoCategoriaArticulo.Col.Emp_Id = pEmp_Id
            _TEcoCategoriaArticulo.Col.Categoria_Id = pCategoria_Id
            ' Remove's failure text is returned unchanged. An empty result therefore means the
            ' Remove call reported success.
            If Not _TEcoCategoriaArticulo.Remove Then
                _Error = _TEcoCategoriaArticulo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_CATEGORIA_ARTICULO"
#Region "OBTENER_UN_ECO_CATEGORIA_ARTICULO"
    ''' <summary>
    ''' Returns Nothing when the key is rejected or no row matches; otherwise returns the loaded
    ''' Col.
    ''' </summary>
    Public Function EcoCategoriaArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoCategoriaArticulo
        ' Starts as Nothing, so a rejected key and a ListKey that finds no row both end as
        ' Nothing. The caller cannot tell those two cases apart from the result alone.
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoCategoriaArticulo = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo
            _TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            _TEcoCategoriaArticulo.Col.Emp_Id = pEmp_Id
            _TEcoCategoriaArticulo.Col.Categoria_Id = pCategoria_Id
            ' ListKey fills the same Col that carries the key. On success, the record returned is
            ' that Col, which now holds the loaded row together with the key values.
            If _TEcoCategoriaArticulo.ListKey Then
                R_TRegevento = _TEcoCategoriaArticulo.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
    ''' <summary>
    ''' Returns Nothing when the key is rejected, as do most list methods in this class.
    ''' </summary>
    Public Function EcoCategoriaArticulo_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoCategoriaArticulo)
        ' Stays Nothing on a rejected key. On an accepted key the result is whatever Lista
        ' returns, passed on without any check for Nothing or an empty list.
        Dim lEcoCategoriaArticulo As List(Of TRegEcoCategoriaArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            _TEcoCategoriaArticulo.Col.Emp_Id = pEmp_Id
            ' Lista takes no argument here. Col.Emp_Id, set just above, is the only input this
            ' method gives it.
            lEcoCategoriaArticulo = _TEcoCategoriaArticulo.Lista
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCategoriaArticulo
    End Function
    ''' <summary>
    ''' Unlike EcoCategoriaArticulo_List, this narrows the result to one branch and goes through
    ''' Lista_Ecommerce.
    ''' </summary>
    Public Function EcoCategoriaArticulo_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoCategoriaArticulo)
        Dim lEcoCategoriaArticulo As List(Of TRegEcoCategoriaArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            _TEcoCategoriaArticulo.Col.Emp_Id = pEmp_Id
            ' Suc_Id is the extra field that sets this apart from EcoCategoriaArticulo_List. With
            ' Emp_Id 1 and Suc_Id 3, the call is scoped to branch 3 of company 1.
            _TEcoCategoriaArticulo.Col.Suc_Id = pSuc_Id

            ' Lista_Ecommerce also takes no argument, so Emp_Id and Suc_Id on Col are its only
            ' inputs from this method.
            lEcoCategoriaArticulo = _TEcoCategoriaArticulo.Lista_Ecommerce
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCategoriaArticulo
    End Function

    ''' <summary>
    ''' The company travels on Col, while the article text and the branch are passed as arguments.
    ''' </summary>
    Public Function Cosultar_Categoria_Nombre_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo As String, ByVal pSuc_Id As Integer) As List(Of TRegEcoCategoriaArticulo)
        Dim lEcoCategoriaArticulo As List(Of TRegEcoCategoriaArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            _TEcoCategoriaArticulo.Col.Emp_Id = pEmp_Id
            ' pArticulo is passed without trimming or any change of case, so any partial or
            ' case-insensitive matching is decided inside the table's method, not here.
            lEcoCategoriaArticulo = _TEcoCategoriaArticulo.Cosultar_Categoria_Nombre_Articulo(pArticulo, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCategoriaArticulo
    End Function

#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    ''' <summary>
    ''' The filter carries every criterion; no company is set on Col here.
    ''' </summary>
    Public Function EcoCategoriaArticulo_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoCategoriaArticulo)
        Dim lEcoCategoriaArticulo As List(Of TRegEcoCategoriaArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCategoriaArticulo As TEcoCategoriaArticulo = New TEcoCategoriaArticulo(_Transaccion.Conexion)
            ' The table object's Col is never touched before this call, so everything ListFiltro
            ' uses must come from pParam.
            lEcoCategoriaArticulo = _TEcoCategoriaArticulo.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCategoriaArticulo
    End Function
#End Region
#End Region
#End Region
#End Region

#Region "ECO_CATEGORIA"
#Region "INSERT_ECO_CATEGORIA"
    ''' <summary>
    ''' Follows the same insert pattern as EcoCategoriaArticulo_Insert, but the record goes to
    ''' TEcoDepartamento and the reported id is Departamento_Id.
    ''' </summary>
    Public Function Departamento_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoDepartamento) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoDepartamento As TEcoDepartamento
            _TEcoDepartamento = New TEcoDepartamento(_Transaccion.Conexion)
            _TEcoDepartamento.Col = pDatos
            If Not _TEcoDepartamento.Insert Then
                _Error = _TEcoDepartamento.MSG_Error
            Else
                ' A new department numbered 7 makes the method return "ID:7". A failure returns
                ' Insert's MSG_Error instead, with no prefix.
                _Error = "ID:" & _TEcoDepartamento.Col.Departamento_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_CATEGORIA"
    Public Function Departamento_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoDepartamento) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoDepartamento As TEcoDepartamento
            _TEcoDepartamento = New TEcoDepartamento(_Transaccion.Conexion)
            ' Modify takes no arguments, so the department's identifying fields must already be
            ' inside pDatos; nothing in this method sets them.
            _TEcoDepartamento.Col = pDatos
            If Not _TEcoDepartamento.Modify() Then
                _Error = _TEcoDepartamento.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_CATEGORIA"
    Public Function Departamento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDepto_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoDepartamento As TEcoDepartamento
            _TEcoDepartamento = New TEcoDepartamento(_Transaccion.Conexion)
            _TEcoDepartamento.Col.Emp_Id = pEmp_Id
            ' pDepto_Id is stored in Departamento_Id, the same field that Departamento_Insert
            ' reports after "ID:". The number returned by that insert can therefore be passed
            ' straight back here.
            _TEcoDepartamento.Col.Departamento_Id = pDepto_Id
            If Not _TEcoDepartamento.Remove Then
                _Error = _TEcoDepartamento.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_CATEGORIA"
#Region "OBTENER_UN_ECO_CATEGORIA"
    Public Function Departamento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDepartamento_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoDepartamento
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoDepartamento = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoDepartamento As TEcoDepartamento
            _TEcoDepartamento = New TEcoDepartamento(_Transaccion.Conexion)
            _TEcoDepartamento.Col.Emp_Id = pEmp_Id
            _TEcoDepartamento.Col.Departamento_Id = pDepartamento_Id
            ' On success Col holds the loaded department and is returned. On failure the Nothing
            ' set at the start is kept.
            If _TEcoDepartamento.ListKey Then
                R_TRegevento = _TEcoDepartamento.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Departamento_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoDepartamento)
        Dim lEcoDepartamento As List(Of TRegEcoDepartamento) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoDepartamento As TEcoDepartamento
            _TEcoDepartamento = New TEcoDepartamento(_Transaccion.Conexion)
            ' Unlike EcoCategoriaArticulo_List, this passes the company to Lista as an argument
            ' and leaves Col untouched.
            lEcoDepartamento = _TEcoDepartamento.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoDepartamento
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Departamento_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoDepartamento)
        Dim lEcoDepartamento As List(Of TRegEcoDepartamento) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoDepartamento As TEcoDepartamento
            _TEcoDepartamento = New TEcoDepartamento(_Transaccion.Conexion)
            ' ListFiltro receives only the filter. No field of the new table object is set first.
            lEcoDepartamento = _TEcoDepartamento.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoDepartamento
    End Function
#End Region
#End Region
#End Region
#End Region
#Region "ECO_CASA"
#Region "INSERT_ECO_CASA"
    Public Function Casa_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoCasa) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCasa As TEcoCasa
            _TEcoCasa = New TEcoCasa(_Transaccion.Conexion)
            _TEcoCasa.Col = pDatos
            If Not _TEcoCasa.Insert Then
                _Error = _TEcoCasa.MSG_Error
            Else
                ' The text after "ID:" is Casa_Id, read from Col after Insert; for example
                ' "ID:15".
                _Error = "ID:" & _TEcoCasa.Col.Casa_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_CASA"
    Public Function Casa_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoCasa) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCasa As TEcoCasa
            _TEcoCasa = New TEcoCasa(_Transaccion.Conexion)
            ' The caller's record replaces Col whole, so Modify works on exactly what the caller
            ' sent for this row.
            _TEcoCasa.Col = pDatos
            If Not _TEcoCasa.Modify() Then
                _Error = _TEcoCasa.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_CASA"
    Public Function Casa_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasa_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCasa As TEcoCasa
            _TEcoCasa = New TEcoCasa(_Transaccion.Conexion)
            _TEcoCasa.Col.Emp_Id = pEmp_Id
            ' Company and Casa_Id form the delete key. No other field is set before Remove.
            _TEcoCasa.Col.Casa_Id = pCasa_Id
            If Not _TEcoCasa.Remove Then
                _Error = _TEcoCasa.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_CASA"
#Region "OBTENER_UN_ECO_CASA"
    Public Function Casa_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCasa_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoCasa
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoCasa = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCasa As TEcoCasa
            _TEcoCasa = New TEcoCasa(_Transaccion.Conexion)
            _TEcoCasa.Col.Emp_Id = pEmp_Id
            _TEcoCasa.Col.Casa_Id = pCasa_Id
            ' ListKey loads into the Col that carries company and Casa_Id, and that filled Col is
            ' the record returned.
            If _TEcoCasa.ListKey Then
                R_TRegevento = _TEcoCasa.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Casa_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoCasa)
        Dim lEcoCasa As List(Of TRegEcoCasa) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCasa As TEcoCasa
            _TEcoCasa = New TEcoCasa(_Transaccion.Conexion)
            ' The company goes to Lista as an argument. The result, which may be Nothing, is
            ' returned unchecked.
            lEcoCasa = _TEcoCasa.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCasa
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Casa_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoCasa)
        Dim lEcoCasa As List(Of TRegEcoCasa) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCasa As TEcoCasa
            _TEcoCasa = New TEcoCasa(_Transaccion.Conexion)
            ' Filtering and paging come from pParam alone.
            lEcoCasa = _TEcoCasa.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCasa
    End Function
#End Region
#End Region
#End Region
#End Region
#Region "ECO_MARCA"
#Region "INSERT_ECO_MARCA"
    Public Function Marca_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoMarca) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoMarca As TEcoMarca
            _TEcoMarca = New TEcoMarca(_Transaccion.Conexion)
            _TEcoMarca.Col = pDatos
            If Not _TEcoMarca.Insert Then
                _Error = _TEcoMarca.MSG_Error
            Else
                ' Marca_Id read after Insert becomes the text after "ID:"; for example, brand 9
                ' gives "ID:9".
                _Error = "ID:" & _TEcoMarca.Col.Marca_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_MARCA"
    Public Function Marca_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoMarca) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoMarca As TEcoMarca
            _TEcoMarca = New TEcoMarca(_Transaccion.Conexion)
            _TEcoMarca.Col = pDatos
            ' A failed Modify returns the table's message. Success leaves the result empty.
            If Not _TEcoMarca.Modify() Then
                _Error = _TEcoMarca.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_MARCA"
    Public Function Marca_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMarca_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoMarca As TEcoMarca
            _TEcoMarca = New TEcoMarca(_Transaccion.Conexion)
            _TEcoMarca.Col.Emp_Id = pEmp_Id
            ' Company and Marca_Id are the only values Remove receives from this method.
            _TEcoMarca.Col.Marca_Id = pMarca_Id
            If Not _TEcoMarca.Remove Then
                _Error = _TEcoMarca.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_MARCA"
#Region "OBTENER_UN_ECO_MARCA"
    Public Function Marca_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMarca_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoMarca
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoMarca = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoMarca As TEcoMarca
            _TEcoMarca = New TEcoMarca(_Transaccion.Conexion)
            _TEcoMarca.Col.Emp_Id = pEmp_Id
            _TEcoMarca.Col.Marca_Id = pMarca_Id
            ' The loaded brand comes back in the Col that held the key. A failed lookup returns
            ' Nothing.
            If _TEcoMarca.ListKey Then
                R_TRegevento = _TEcoMarca.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Marca_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoMarca)
        Dim lEcoMarca As List(Of TRegEcoMarca) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoMarca As TEcoMarca
            _TEcoMarca = New TEcoMarca(_Transaccion.Conexion)
            ' The company goes as an argument to Lista, so it is passed per call rather than
            ' through Col.
            lEcoMarca = _TEcoMarca.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoMarca
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Marca_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoMarca)
        Dim lEcoMarca As List(Of TRegEcoMarca) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoMarca As TEcoMarca
            _TEcoMarca = New TEcoMarca(_Transaccion.Conexion)
            ' All criteria for this list travel inside pParam.
            lEcoMarca = _TEcoMarca.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoMarca
    End Function
#End Region
#End Region
#End Region
#End Region
#Region "ECO_ARTICULO"
#Region "INSERT_ECO_ARTICULO"
    Public Function Articulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticulo) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col = pDatos
            If Not _TEcoArticulo.Insert Then
                _Error = _TEcoArticulo.MSG_Error
            Else
                ' Articulo_Id is text, so the part after "ID:" can be any article code, for
                ' example "ID:A100". Callers must not parse it as a number.
                _Error = "ID:" & _TEcoArticulo.Col.Articulo_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_ARTICULO"
    Public Function Articulo_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoArticulo) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col = pDatos
            ' The whole article record from the caller is what Modify sees. Nothing is merged in
            ' from the stored row.
            If Not _TEcoArticulo.Modify() Then
                _Error = _TEcoArticulo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_ARTICULO"
    ''' <summary>
    ''' Article keys are strings, so pArticulo_Id is a String here, unlike the numeric keys of the
    ''' other catalogue tables.
    ''' </summary>
    Public Function Articulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' The text id is stored as received, with no trimming. "A100 " and "A100" therefore
            ' reach Remove as different values.
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id
            If Not _TEcoArticulo.Remove Then
                _Error = _TEcoArticulo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_ARTICULO"
#Region "OBTENER_UN_ECO_ARTICULO"
    Public Function Articulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegEcoArticulo
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoArticulo = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' The key is the company plus the text article id, both set on Col before ListKey
            ' loads into that same Col.
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id
            If _TEcoArticulo.ListKey Then
                R_TRegevento = _TEcoArticulo.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Articulo_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoArticulo)
        Dim lEcoArticulo As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            ' The company goes to Lista as an argument. There is no branch filter here, unlike
            ' ListaArticuloxSucursal below.
            lEcoArticulo = _TEcoArticulo.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoArticulo
    End Function
#End Region

    Public Function ListaArticuloxSucursal(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        Dim lEcoArticulo As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            ' Company and branch both go to ListaArticuloxSucursal as arguments; Col is left
            ' untouched.
            lEcoArticulo = _TEcoArticulo.ListaArticuloxSucursal(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoArticulo
    End Function


#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Articulo_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoArticulo)
        Dim lEcoArticulo As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            ' Only pParam drives this list.
            lEcoArticulo = _TEcoArticulo.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoArticulo
    End Function
#End Region
#End Region
    '----------------------- ARTICULO PARA EL DETALLE
    Public Function Consultar_Articulo_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As TRegEcoArticulo
        ' Returns the detail of the article as it should be shown. For a parent, that is the
        ' detail of its matching variant; otherwise it is the article itself. The result is
        ' Nothing when the key is rejected or no variant matches.
        Dim EcoArtic As TRegEcoArticulo = Nothing
        If ValidarConexion(pConexion) Then

            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' Neither the parent check nor the variation list below receives the article as an
            ' argument, so these two Col fields are how those calls get the company and article.
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id
            ' A nonzero result marks pArticulo_Id as a parent with variants for this branch. Zero
            ' means the article is shown as it is.
            Dim iArticuloEsPadre As Integer = _TEcoArticulo.Consultar_Articulo_Es_Padre(pSuc_Id)
            ' Example: for parent "P1" in branch 3, the parent check returns a nonzero value. The
            ' variations give the ids {7, 9}, the table maps P1 plus {7, 9} to variant "V1", and
            ' the detail of V1 in branch 3 is returned.
            If iArticuloEsPadre <> 0 Then
                'ES PADRE
                'LISTAMOS LAS VARIACIONES DEL ARTICULO PADRE
                Dim lArtAttDet As List(Of TRegVariacionArticulo) = _TEcoArticulo.Consultar_Articulo_Variaciones()
                ' A parent with no variation list falls back to its own detail rather than
                ' returning nothing.
                If Not IsNothing(lArtAttDet) Then
                    ' Only attribute details with Base 1 or -1 are used to pick the variant. For
                    ' example, rows (7, Base 1), (9, Base -1) and (12, Base 0) give {7, 9}.
                    Dim lArtAttDetIds() As Integer = lArtAttDet.Where(Function(A) A.Base = 1 Or A.Base = -1).Select(Function(A) A.Atributo_Detalle_Id).ToArray
                    ' The parent id is passed explicitly here, together with the filtered ids,
                    ' rather than through Col. The reply is the id of the single variant that
                    ' matches, as text.
                    Dim sArticuloVarianteId = _TEcoArticulo.Consultar_Articulo_Detalle_Variacion(pArticulo_Id, lArtAttDetIds)
                    ' An empty id means no variant has exactly that attribute combination, so the
                    ' result stays Nothing.
                    If Not sArticuloVarianteId.Equals("") Then
                        'EL ARTICULO ESTA DISPONIBLE
                        _TEcoArticulo.Col.Emp_Id = pEmp_Id
                        ' Col is reused. Emp_Id is set again and Articulo_Id changes from the
                        ' parent to the variant, so the detail call loads the variant. Trim drops
                        ' surrounding spaces, so " V1 " is looked up as "V1".
                        _TEcoArticulo.Col.Articulo_Id = sArticuloVarianteId.Trim
                        ' The detail call returns the record directly, so EcoArtic is Nothing here
                        ' only if that call returns Nothing.
                        EcoArtic = _TEcoArticulo.Consultar_Articulo_Detalle(pSuc_Id)
                    End If
                Else
                    ' Col still holds the parent's id at this point, so this loads the parent's
                    ' own detail for the branch.
                    EcoArtic = _TEcoArticulo.Consultar_Articulo_Detalle(pSuc_Id)
                End If
            Else
                'ES SOLO VARIANTE
                EcoArtic = _TEcoArticulo.Consultar_Articulo_Detalle(pSuc_Id)
            End If
        End If
        _Transaccion.Conexion.Close()
        Return EcoArtic
    End Function
    Public Function Consultar_Articulo_Por_Nombre(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pNombre As String) As List(Of TRegEcoArticulo)
        Dim LEcoArtic As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then

            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' The name search is matched through Nombre_Corto.
            _TEcoArticulo.Col.Nombre_Corto = pNombre
            ' The branch goes as an argument, while the company and the search text travel on Col.
            LEcoArtic = _TEcoArticulo.Consultar_Articulo_Por_Nombre(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return LEcoArtic
    End Function
    Public Function Consultar_Articulo_Por_Nombre_Precios(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pNombre As String, ByVal pPrecioIni As Double, ByVal pPrecioFin As Double) As List(Of TRegEcoArticulo)
        Dim LEcoArtic As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            _TEcoArticulo.Col.Nombre_Corto = pNombre
            ' Precio1 and Precio2 carry the lower and upper bounds of the price range from
            ' pPrecioIni and pPrecioFin.
            _TEcoArticulo.Col.Precio1 = pPrecioIni
            ' The two bounds are passed in the order given, without being compared or swapped. For
            ' example, Precio1 10000 and Precio2 25000 reach the table as they are, together with
            ' Nombre_Corto.
            _TEcoArticulo.Col.Precio2 = pPrecioFin
            ' The branch is the only argument. The name and both price bounds travel on Col.
            LEcoArtic = _TEcoArticulo.Consultar_Articulo_Por_Nombre_Precios(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return LEcoArtic
    End Function

    Public Function Consultar_Articulo_Por_Categoria(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCategoria As Integer) As List(Of TRegEcoArticulo)
        Dim LEcoArtic As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then

            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' The category travels on Col, and the call that follows reuses the method that also
            ' takes a subcategory.
            _TEcoArticulo.Col.Categoria_Id = pCategoria
            ' Nothing is passed as the second argument, so the search is made with the branch and
            ' the category on Col and no value in that second place.
            LEcoArtic = _TEcoArticulo.Consultar_Articulo_Por_Categoria_SubCategoria(pSuc_Id, Nothing)
        End If

        _Transaccion.Conexion.Close()
        Return LEcoArtic
    End Function
    Public Function Consultar_Articulos_Por_Categorias(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticuloNombre As String, ByVal pCategoria As Integer) As List(Of TRegEcoArticulo)
        Dim LEcoArtic As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then

            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            _TEcoArticulo.Col.Categoria_Id = pCategoria
            ' This search sets Nombre, not Nombre_Corto as the plain name search does, together
            ' with the category.
            _TEcoArticulo.Col.Nombre = pArticuloNombre
            ' The category is sent twice, on Col and as a one-element array. For example, category
            ' 12 reaches the table both as Col.Categoria_Id and as {12}.
            LEcoArtic = _TEcoArticulo.Consultar_Articulos_Por_Categorias(pSuc_Id, {pCategoria})
        End If

        _Transaccion.Conexion.Close()
        Return LEcoArtic
    End Function
    Public Function Consultar_Sustitutos_Por_Articulo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo As String) As List(Of TRegEcoArticuloSustituto)
        Dim LEcoArtic As List(Of TRegEcoArticuloSustituto) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArtSustituto As TEcoArticuloSustituto
            _TEcoArtSustituto = New TEcoArticuloSustituto(_Transaccion.Conexion)
            ' pEmpresa plays the part that pEmp_Id plays in other methods. It goes into Col.Emp_Id
            ' of the substitute table, not the article table.
            _TEcoArtSustituto.Col.Emp_Id = pEmpresa
            _TEcoArtSustituto.Col.Articulo_Id = pArticulo

            ' Substitutes are looked up on the substitute table for the given article and branch.
            LEcoArtic = _TEcoArtSustituto.Consultar_Sustitutos_Por_Articulo(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return LEcoArtic
    End Function
    Public Function Consultar_Articulo_Variaciones(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pArticulo As String) As List(Of TRegVariacionArticulo)
        Dim LArtVar As List(Of TRegVariacionArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmpresa
            _TEcoArticulo.Col.Articulo_Id = pArticulo
            ' Unlike Consultar_Articulo_Detalle, this returns the variation rows themselves rather
            ' than using them to pick a variant.
            LArtVar = _TEcoArticulo.Consultar_Articulo_Variaciones()
            ' The filter runs only when a list came back, so a Nothing from the table passes
            ' through unchanged. For example, rows with RepresentaImagen 0, 1 and 0 leave two
            ' rows.
            If Not IsNothing(LArtVar) Then
                ' Only rows with RepresentaImagen = 0 are returned; every other row is dropped
                ' from this list.
                LArtVar = LArtVar.Where(Function(A) A.RepresentaImagen = 0).ToList
            End If
        End If
        _Transaccion.Conexion.Close()
        Return LArtVar
    End Function
    Public Function Consultar_Articulos_Nuevos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        Dim LArtVar As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' The company goes on Col and the branch as the argument. The list that
            ' Consultar_Articulos_Nuevos returns is passed on unchecked.
            LArtVar = _TEcoArticulo.Consultar_Articulos_Nuevos(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return LArtVar
    End Function
    Public Function Consultar_Articulos_TopVentas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoArticulo)
        Dim LArtVar As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            ' Set up the same way as Consultar_Articulos_Nuevos; only the table method called
            ' differs.
            LArtVar = _TEcoArticulo.Consultar_Articulos_TopVentas(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return LArtVar
    End Function

    ''' <summary>
    ''' Loads the variant that matches a combination of attribute detail ids chosen by the caller.
    ''' Returns Nothing when no variant has that combination or the key is rejected.
    ''' </summary>
    Public Function Consultar_Articulo_Detalle_Variacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal pArtAttrDetIds() As Integer) As TRegEcoArticulo
        Dim EcoArtic As TRegEcoArticulo = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            ' Unlike Consultar_Articulo_Detalle, no parent check runs first and no Base filter is
            ' applied. The caller's ids go through as given, and Col.Emp_Id is not set before this
            ' call.
            Dim sArticuloVarianteId = _TEcoArticulo.Consultar_Articulo_Detalle_Variacion(pArticulo_Id, pArtAttrDetIds)
            ' An empty id means no variant matched, and nothing is loaded.
            If Not sArticuloVarianteId.Equals("") Then
                'EL ARTICULO ESTA DISPONIBLE
                _TEcoArticulo.Col.Emp_Id = pEmp_Id
                ' Emp_Id is set only here, just before the detail load. The variant id is trimmed,
                ' so a reply of " V4 " loads "V4".
                _TEcoArticulo.Col.Articulo_Id = sArticuloVarianteId.Trim
                ' The variant detail is loaded for the caller's branch and returned as the table
                ' gives it.
                EcoArtic = _TEcoArticulo.Consultar_Articulo_Detalle(pSuc_Id)
            End If
        End If
        _Transaccion.Conexion.Close()
        Return EcoArtic
    End Function
    Public Function Consultar_Imagenes_Articulos_Variacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoArticulo)
        Dim lAticulos As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id

            ' Company and article travel on Col and the branch as the argument. The list of
            ' variation images is returned unchanged.
            lAticulos = _TEcoArticulo.Consultar_Imagenes_Articulos_Variacion(pSuc_Id)

        End If

        _Transaccion.Conexion.Close()
        Return lAticulos
    End Function
    Public Function Consultar_Articulos_Clientes_Tambien_Compraron(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoArticulo)
        Dim lAticulos As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id

            ' The article goes both on Col and as a one-element array, for example {"A100"}, which
            ' is the form this table method takes.
            lAticulos = _TEcoArticulo.Consultar_Articulos_Clientes_Tambien_Compraron(pSuc_Id, {pArticulo_Id})
        End If

        _Transaccion.Conexion.Close()
        Return lAticulos
    End Function

    Public Function Consultar_Articulos_Para_Detalle_Variacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pArtAttrDetIds() As Integer) As List(Of TRegEcoArticulo)
        Dim LEcoArtic As List(Of TRegEcoArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id
            ' The caller's attribute detail ids are passed straight through.
            ' Consultar_Articulo_Detalle, by contrast, first keeps only those with Base 1 or -1.
            LEcoArtic = _TEcoArticulo.Consultar_Articulos_Para_Detalle_Variacion(pArtAttrDetIds)
        End If
        _Transaccion.Conexion.Close()
        Return LEcoArtic
    End Function
    Public Function Consultar_Attributo_Texto_Por_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegVariacionArticulo)
        Dim _listaTmp As List(Of TRegVariacionArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticulo As TEcoArticulo
            _TEcoArticulo = New TEcoArticulo(_Transaccion.Conexion)
            _TEcoArticulo.Col.Emp_Id = pEmp_Id
            _TEcoArticulo.Col.Articulo_Id = pArticulo_Id
            ' Company and article travel on Col and the branch as the argument. The variation rows
            ' come back without the RepresentaImagen filter used in
            ' Consultar_Articulo_Variaciones.
            _listaTmp = _TEcoArticulo.Consultar_Attributo_Texto_Por_Articulo(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return _listaTmp
    End Function
#End Region
#End Region
#Region "ECO_ARTICULO_IMAGENES"
#Region "INSERT_ECO_ARTICULO_IMAGENES"
    Public Function Imagen_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloImagenes) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticuloImagenes As TEcoArticuloImagenes
            _TEcoArticuloImagenes = New TEcoArticuloImagenes(_Transaccion.Conexion)
            _TEcoArticuloImagenes.Col = pDatos
            If Not _TEcoArticuloImagenes.Insert Then
                _Error = _TEcoArticuloImagenes.MSG_Error
            Else
                ' Imagen_Id is read back after Insert, so an image stored as 31 returns "ID:31".
                _Error = "ID:" & _TEcoArticuloImagenes.Col.Imagen_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_ARTICULO_IMAGENES"
    Public Function Imagen_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloImagenes) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticuloImagenes As TEcoArticuloImagenes
            _TEcoArticuloImagenes = New TEcoArticuloImagenes(_Transaccion.Conexion)
            ' The image record from the caller replaces Col whole before Modify runs.
            _TEcoArticuloImagenes.Col = pDatos
            If Not _TEcoArticuloImagenes.Modify() Then
                _Error = _TEcoArticuloImagenes.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_ARTICULO_IMAGENES"
    ''' <summary>
    ''' The row is found by company and Imagen_Id (the id Imagen_Insert returns).
    ''' </summary>
    Public Function Imagen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImagen_Id As String) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticuloImagenes As TEcoArticuloImagenes
            _TEcoArticuloImagenes = New TEcoArticuloImagenes(_Transaccion.Conexion)
            _TEcoArticuloImagenes.Col.Emp_Id = pEmp_Id
            ' pImagen_Id is stored in Col.Imagen_Id as received. Company and image id are the only
            ' delete inputs.
            _TEcoArticuloImagenes.Col.Imagen_Id = pImagen_Id
            If Not _TEcoArticuloImagenes.Remove Then
                _Error = _TEcoArticuloImagenes.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_ARTICULO_IMAGENES"
#Region "OBTENER_UN_ECO_ARTICULO_IMAGENES"
    ''' <summary>
    ''' The lookup key is the company, the image id and the article id together.
    ''' </summary>
    Public Function Imagen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pImagen_Id As Integer, ByVal pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegEcoArticuloImagenes
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoArticuloImagenes = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticuloImagenes As TEcoArticuloImagenes
            _TEcoArticuloImagenes = New TEcoArticuloImagenes(_Transaccion.Conexion)
            _TEcoArticuloImagenes.Col.Emp_Id = pEmp_Id
            _TEcoArticuloImagenes.Col.Imagen_Id = pImagen_Id
            ' All three key fields are set before ListKey. Leaving out the article would send
            ' whatever value Col started with.
            _TEcoArticuloImagenes.Col.Articulo_Id = pArticulo_Id
            If _TEcoArticuloImagenes.ListKey Then
                R_TRegevento = _TEcoArticuloImagenes.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    ''' <summary>
    ''' Lists the images of one article of one company.
    ''' </summary>
    Public Function Imagen_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloId As String) As List(Of TRegEcoArticuloImagenes)
        Dim lEcoArticuloImagenes As List(Of TRegEcoArticuloImagenes) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoArticuloImagenes As TEcoArticuloImagenes
            _TEcoArticuloImagenes = New TEcoArticuloImagenes(_Transaccion.Conexion)
            ' Company and article go to Lista as arguments, so Col is never set in this method.
            lEcoArticuloImagenes = _TEcoArticuloImagenes.Lista(pEmp_Id, pArticuloId)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoArticuloImagenes
    End Function
#End Region
#End Region
#End Region
#Region "ECO_ARTICULO_CARACTERISTICAS"

#Region "INSERT_ECO_ARTICULO_CARACTERISTICAS"
    Public Function ArticuloCaracteristicas_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloCaracteristicas) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCaracteristicas As TEcoCaracteristicas
            _TEcoCaracteristicas = New TEcoCaracteristicas(_Transaccion.Conexion)
            _TEcoCaracteristicas.Col = pDatos
            If Not _TEcoCaracteristicas.Insert Then
                _Error = _TEcoCaracteristicas.MSG_Error
            Else
                ' The characteristic's Caracteristica_Id after Insert becomes the text after
                ' "ID:", for example "ID:5".
                _Error = "ID:" & _TEcoCaracteristicas.Col.Caracteristica_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "UPDATE_ECO_ARTICULO_CARACTERISTICAS"
    Public Function ArticuloCaracteristicas_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloCaracteristicas) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCaracteristicas As TEcoCaracteristicas
            _TEcoCaracteristicas = New TEcoCaracteristicas(_Transaccion.Conexion)
            _TEcoCaracteristicas.Col = pDatos
            ' The caller's record is what Modify sees; its failure text is the result.
            If Not _TEcoCaracteristicas.Modify() Then
                _Error = _TEcoCaracteristicas.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "DELETE_ECO_ARTICULO_CARACTERISTICAS"
    Public Function ArticuloCaracteristicas_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCaracteristicas_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEcoCaracteristicas As TEcoCaracteristicas
            _TEcoCaracteristicas = New TEcoCaracteristicas(_Transaccion.Conexion)
            _TEcoCaracteristicas.Col.Emp_Id = pEmp_Id
            ' The delete key is company plus Caracteristica_Id, with no article.
            ' ArticuloCaracteristicas_ListKey, by contrast, also sets the article.
            _TEcoCaracteristicas.Col.Caracteristica_Id = pCaracteristicas_Id
            If Not _TEcoCaracteristicas.Remove Then
                _Error = _TEcoCaracteristicas.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "SELECT_ECO_ARTICULO_CARACTERISTICAS"

#Region "OBTENER_UN_ECO_ARTICULO_CARACTERISTICAS"
    ''' <summary>
    ''' The key includes the article as well as the characteristic id.
    ''' </summary>
    Public Function ArticuloCaracteristicas_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloId As String, ByVal pCaracteristticaId As Integer) As WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoArticuloCaracteristicas = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCaracteristicas As TEcoCaracteristicas
            _TEcoCaracteristicas = New TEcoCaracteristicas(_Transaccion.Conexion)
            _TEcoCaracteristicas.Col.Emp_Id = pEmp_Id
            _TEcoCaracteristicas.Col.Articulo_Id = pArticuloId
            ' The key is company, article and characteristic id together.
            _TEcoCaracteristicas.Col.Caracteristica_Id = pCaracteristticaId
            If _TEcoCaracteristicas.ListKey Then
                R_TRegevento = _TEcoCaracteristicas.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function ArticuloCaracteristicas_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloId As String) As List(Of TRegEcoArticuloCaracteristicas)
        Dim lEcoCaracteristicas As List(Of TRegEcoArticuloCaracteristicas) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCaracteristicas As TEcoCaracteristicas
            _TEcoCaracteristicas = New TEcoCaracteristicas(_Transaccion.Conexion)
            _TEcoCaracteristicas.Col.Emp_Id = pEmp_Id
            _TEcoCaracteristicas.Col.Articulo_Id = pArticuloId
            ' Company and article travel on Col and Lista takes no arguments, whereas Imagen_List
            ' passes both to Lista directly.
            lEcoCaracteristicas = _TEcoCaracteristicas.Lista
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCaracteristicas
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function ArticuloCaracteristicas_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoArticuloCaracteristicas)
        Dim lEcoCaracteristicas As List(Of TRegEcoArticuloCaracteristicas) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEcoCaracteristicas As TEcoCaracteristicas
            _TEcoCaracteristicas = New TEcoCaracteristicas(_Transaccion.Conexion)
            ' pParam alone drives this list.
            lEcoCaracteristicas = _TEcoCaracteristicas.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lEcoCaracteristicas
    End Function
#End Region
#End Region
#End Region
#End Region

    '-------------------------------------------ECO_PROMOCION----------------------------------------

    Public Function Promocion_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoPromocion)
        ' Starts as an empty list, so a rejected key returns an empty list here. Most other list
        ' methods return Nothing in that case.
        Dim lPromocion As List(Of TRegEcoPromocion) = New List(Of TRegEcoPromocion)
        ' When the key is rejected, the empty list set above is what the caller receives.
        If ValidarConexion(pConexion) Then
            Dim _TPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            ' The company goes to Lista as an argument. Its result replaces the empty list, so a
            ' Nothing from Lista does reach the caller.
            lPromocion = _TPromocion.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lPromocion
    End Function
    ''' <summary>
    ''' Lists the active promotions of one branch. A rejected key likewise returns an empty list.
    ''' </summary>
    Public Function Promocion_Lista_Activas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoPromocion)
        Dim lPromocion As List(Of TRegEcoPromocion) = New List(Of TRegEcoPromocion)
        If ValidarConexion(pConexion) Then
            Dim _TPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _TPromocion.Col.Emp_Id = pEmp_Id
            _TPromocion.Col.Suc_Id = pSuc_Id
            ' Company and branch travel on Col, and Lista_Activas takes no arguments. Any Nothing
            ' it returns replaces the empty default.
            lPromocion = _TPromocion.Lista_Activas
        End If
        _Transaccion.Conexion.Close()
        Return lPromocion
    End Function

#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Promocion_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoPromocion)
        Dim lPromocion As List(Of TRegEcoPromocion) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TPromocion As TEcoPromocion
            _TPromocion = New TEcoPromocion(_Transaccion.Conexion)
            ' Unlike the other two promotion lists, this one starts as Nothing, so a rejected key
            ' returns Nothing here.
            lPromocion = _TPromocion.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lPromocion
    End Function
#End Region
#End Region
    Public Function Promocion_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoPromocion) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            ' The promotion record replaces Col before Insert. On success its Id follows "ID:",
            ' for example "ID:20".
            _EcoPromocion.Col = pDatos
            If Not _EcoPromocion.Insert Then
                _Error = _EcoPromocion.MSG_Error
            Else
                ' Promotions return their Id after "ID:".
                _Error = "ID:" & _EcoPromocion.Col.Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function Promocion_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoPromocion) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col = pDatos
            ' Modify works on the caller's promotion record as sent.
            If Not _EcoPromocion.Modify() Then
                _Error = _EcoPromocion.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function Promocion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col.Emp_Id = pEmp_Id
            _EcoPromocion.Col.Id = pPromocion_Id
            ' Usuario_Id goes on Col with the key, so Remove has the acting user along with the
            ' company and promotion id.
            _EcoPromocion.Col.Usuario_Id = pUsuario_Id
            If Not _EcoPromocion.Remove Then
                _Error = _EcoPromocion.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' A rejected key returns "Conexión invalida!" here and in Promocion_Vence, not the "Conexion
    ''' invalid!" used elsewhere. Callers that match on the text must accept both forms.
    ''' </summary>
    Public Function Promocion_Anular(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col.Emp_Id = pEmp_Id
            _EcoPromocion.Col.Id = pPromocion_Id
            _EcoPromocion.Col.Usuario_Id = pUsuario_Id
            ' Anular is a separate call from Remove on the same table. It receives the same three
            ' fields on Col, and its failure text is the result.
            If Not _EcoPromocion.Anular Then
                _Error = _EcoPromocion.MSG_Error
            End If
        Else
            _Error = "Conexión invalida!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function Promocion_Vence(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col.Emp_Id = pEmp_Id
            _EcoPromocion.Col.Id = pPromocion_Id
            ' Vence needs only the company and promotion id on Col; no user is set.
            If Not _EcoPromocion.Vence Then
                _Error = _EcoPromocion.MSG_Error
            End If
        Else
            _Error = "Conexión invalida!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' Works on every promotion of the company at once; no promotion id is set.
    ''' </summary>
    Public Function Promocion_Vencidos(ByVal pConexion As String, ByVal pEmp_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col.Emp_Id = pEmp_Id
            ' Vencidos runs with only the company on Col, so it acts on the company's promotions
            ' as a group rather than on one id.
            If Not _EcoPromocion.Vencidos Then
                _Error = _EcoPromocion.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' The user id travels with the key, as it does for Promocion_Delete and Promocion_Anular.
    ''' </summary>
    Public Function Promocion_Aplicar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col.Emp_Id = pEmp_Id
            _EcoPromocion.Col.Id = pPromocion_Id
            _EcoPromocion.Col.Usuario_Id = pUsuario_Id
            ' Aplicar answers with a Boolean, and its failure text becomes the result.
            If Not _EcoPromocion.Aplicar Then
                _Error = _EcoPromocion.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function Promocion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegEcoPromocion
        Dim R_TRegEcoPromocion As TRegEcoPromocion = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocion As TEcoPromocion = New TEcoPromocion(_Transaccion.Conexion)
            _EcoPromocion.Col.Emp_Id = pEmp_Id
            _EcoPromocion.Col.Id = pPromocion_Id
            ' The promotion id goes in Col.Id. On success the loaded promotion is returned in that
            ' same Col.
            If _EcoPromocion.ListKey Then
                R_TRegEcoPromocion = _EcoPromocion.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegEcoPromocion
    End Function
    ''' <summary>
    ''' Terms and conditions are found through the promotion id set on Promocion_Id, not through an
    ''' id of their own.
    ''' </summary>
    Public Function PromocionTerminoCondicion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPromocion_Id As Integer) As TRegEcoPromocionTerminoCondicion
        Dim R_TRegEcoPromocionTerminoCondicion As TRegEcoPromocionTerminoCondicion = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoPromocionTerminoCondicion As TEcoPromocionTerminoCondicion = New TEcoPromocionTerminoCondicion(_Transaccion.Conexion)
            _EcoPromocionTerminoCondicion.Col.Emp_Id = pEmp_Id
            ' Company and promotion id are set before ListKey, which loads into the same Col that
            ' is returned.
            _EcoPromocionTerminoCondicion.Col.Promocion_Id = pPromocion_Id
            If _EcoPromocionTerminoCondicion.ListKey Then
                R_TRegEcoPromocionTerminoCondicion = _EcoPromocionTerminoCondicion.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegEcoPromocionTerminoCondicion
    End Function

    '=============================== SUSTITUTOS ===============================
#Region "ECO_ARTICULO_SUSTITUTOS"


#Region "INSERT_ECO_ARTICULO_SUSTITUTO"
    Public Function ArticuloSustituto_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloSustituto) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustituto
            _TEco = New TEcoArticuloSustituto(_Transaccion.Conexion)
            _TEco.Col = pDatos
            If Not _TEco.Insert Then
                _Error = _TEco.MSG_Error
            Else
                ' Sustituto_Id after Insert follows "ID:", for example "ID:3". That number is what
                ' the delete, ListKey and detail methods for this group take.
                _Error = "ID:" & _TEco.Col.Sustituto_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "UPDATE_ECO_ARTICULO_SUSTITUTO"
    Public Function ArticuloSustituto_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloSustituto) As String
        Dim _Error As String = ""
        ' Visual Basic names are not case-sensitive, so ValidarConExion is the same
        ' ValidarConexion call used everywhere else.
        If ValidarConExion(pConexion) Then
            Dim _TEco As TEcoArticuloSustituto
            _TEco = New TEcoArticuloSustituto(_Transaccion.Conexion)
            _TEco.Col = pDatos
            If Not _TEco.Modify() Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "DELETE_ECO_ARTICULO_SUSTITUTO"
    Public Function ArticuloSustituto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSustituto_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConExion(pConexion) Then
            Dim _TEco As TEcoArticuloSustituto
            _TEco = New TEcoArticuloSustituto(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            ' The group is deleted by company and Sustituto_Id only.
            _TEco.Col.Sustituto_Id = pSustituto_Id
            If Not _TEco.Remove Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "SELECT_ECO_ARTICULO_SUSTITUTO"

#Region "OBTENER_UN_ECO_ARTICULO_SUSTITUTO"
    Public Function ArticuloSustituto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloSustituto_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoArticuloSustituto
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoArticuloSustituto = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustituto
            _TEco = New TEcoArticuloSustituto(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            ' pArticuloSustituto_Id goes into Sustituto_Id, the id that ArticuloSustituto_Insert
            ' reports.
            _TEco.Col.Sustituto_Id = pArticuloSustituto_Id
            If _TEco.ListKey Then
                R_TRegevento = _TEco.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region

#Region "OBTENER_LISTA_PAGINADA"
    Public Function ArticuloSustituto_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloId As String) As List(Of TRegEcoArticuloSustituto)
        Dim lArticuloSustituto As List(Of TRegEcoArticuloSustituto) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustituto
            _TEco = New TEcoArticuloSustituto(_Transaccion.Conexion)
            ' Company and article go to Lista as arguments. This lists the substitute groups by
            ' article, while ArticuloSustitutoDetalle_List lists by group.
            lArticuloSustituto = _TEco.Lista(pEmp_Id, pArticuloId)
        End If
        _Transaccion.Conexion.Close()
        Return lArticuloSustituto
    End Function
#End Region

#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function ArticuloSustituto_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoArticuloSustituto)
        Dim lArticuloSustituto As List(Of TRegEcoArticuloSustituto) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustituto
            _TEco = New TEcoArticuloSustituto(_Transaccion.Conexion)
            ' pParam carries every criterion for this list.
            lArticuloSustituto = _TEco.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lArticuloSustituto
    End Function
#End Region
#End Region

#End Region
#End Region

    '---------------Detalle Articulo Sustituto-----------------------
#Region "ECO_ARTICULO_SUSTITUTO_DETALLE"

#Region "INSERT_ECO_ARTICULO_SUSTITUTO_DETALLE"
    Public Function ArticuloSustitutoDetalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloSustitutoDetalle) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustutitoDetalle
            _TEco = New TEcoArticuloSustutitoDetalle(_Transaccion.Conexion)
            ' The detail record from the caller replaces Col; the group it belongs to travels
            ' inside it as Sustituto_Id.
            _TEco.Col = pDatos
            If Not _TEco.Insert Then
                _Error = _TEco.MSG_Error
            Else
                ' The returned id is the parent Sustituto_Id, because a detail row is keyed by
                ' that group plus an article.
                _Error = "ID:" & _TEco.Col.Sustituto_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "DELETE_ECO_ARTICULO_SUSTITUTO_DETALLE"
    ''' <summary>
    ''' RemoveOne deletes a single article from the substitute group.
    ''' ArticuloSustitutoDetalle_Delete below clears the whole group.
    ''' </summary>
    Public Function ArticuloSustitutoDetalle_DeleteOne(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloSustituto_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustutitoDetalle
            _TEco = New TEcoArticuloSustutitoDetalle(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            _TEco.Col.Sustituto_Id = pArticuloSustituto_Id
            _TEco.Col.Articulo_Id = pArticulo_Id
            ' Company, group and article together identify the one line that RemoveOne deletes.
            If Not _TEco.RemoveOne Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function

    Public Function ArticuloSustitutoDetalle_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloSustituto_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustutitoDetalle
            _TEco = New TEcoArticuloSustutitoDetalle(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            _TEco.Col.Sustituto_Id = pArticuloSustituto_Id
            ' Only company and Sustituto_Id are set, with no article, and Remove is used instead
            ' of RemoveOne. That is how this call covers the whole group.
            If Not _TEco.Remove Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "SELECT_ECO_ARTICULO_SUSTITUTO_DETALLE"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function ArticuloSustitutoDetalle_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSustituto_Id As Integer) As List(Of TRegEcoArticuloSustitutoDetalle)
        Dim lArticuloSustitutoDetalle As List(Of TRegEcoArticuloSustitutoDetalle) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSustutitoDetalle
            _TEco = New TEcoArticuloSustutitoDetalle(_Transaccion.Conexion)
            ' Company and group id go to Lista as arguments, so the result is the lines of one
            ' group.
            lArticuloSustitutoDetalle = _TEco.Lista(pEmp_Id, pSustituto_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lArticuloSustitutoDetalle
    End Function
#End Region
#End Region

#End Region

    '=============================== SUGERIDOS ARTICULOS ===============================
#Region "ECO_ARTICULO_SUGERIDO"

#Region "INSERT_ECO_ARTICULO_SUGERIDO"
    Public Function ArticuloSugerido_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloSugerido) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            _TEco.Col = pDatos
            ' The suggestion record from the caller replaces Col whole before Insert.
            If Not _TEco.Insert Then
                _Error = _TEco.MSG_Error
            Else
                ' A suggestion returns its Sustituto_Id after "ID:".
                _Error = "ID:" & _TEco.Col.Sustituto_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_ARTICULO_SUGERIDO"
    ''' <summary>
    ''' Removes one suggested pair, identified by the company, Sustituto_Id and article.
    ''' </summary>
    Public Function ArticuloSugerido_DeleteOne(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloSustituto_Id As String, ByVal pArticulo_Id As String) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            ' pArticuloSustituto_Id is text here and goes into Sustituto_Id, the same field Insert
            ' reports after "ID:".
            _TEco.Col.Sustituto_Id = pArticuloSustituto_Id
            _TEco.Col.Articulo_Id = pArticulo_Id
            If Not _TEco.RemoveOne Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function

    ''' <summary>
    ''' Removes the suggestions by company and article, with no Sustituto_Id set.
    ''' </summary>
    Public Function ArticuloSugerido_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            ' Sustituto_Id is never set, so Remove receives company and article with Sustituto_Id
            ' left at the value the new table object started with.
            _TEco.Col.Articulo_Id = pArticulo_Id
            If Not _TEco.Remove Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "SELECT_ECO_ARTICULO_SUGERIDO"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function ArticuloSugerido_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoArticuloSugerido)
        Dim lArticuloSugerido As List(Of TRegEcoArticuloSugerido) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            ' Company and article go to Lista as arguments. The list is returned without checking
            ' for Nothing.
            lArticuloSugerido = _TEco.Lista(pEmp_Id, pArticulo_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lArticuloSugerido

    End Function
#End Region
#End Region
    ''' <summary>
    ''' Suggestions for one article as shown in one branch.
    ''' </summary>
    Public Function Consultar_Sugeridos_Por_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoArticuloSugerido)
        Dim lArticuloSugerido As List(Of TRegEcoArticuloSugerido) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            _TEco.Col.Articulo_Id = pArticulo_Id
            ' Company and article travel on Col and the branch as the argument, which is how this
            ' differs from ArticuloSugerido_List.
            lArticuloSugerido = _TEco.Consultar_Sugeridos_Por_Articulo(pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lArticuloSugerido
    End Function

    Public Function ArticuloSugerido_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloSugerido) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            _TEco.Col = pDatos
            ' Modify works on the caller's suggestion as sent; its failure text becomes the
            ' result.
            If Not _TEco.Modify() Then
                _Error = _TEco.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' The key is the company, the article and the Sustituto_Id.
    ''' </summary>
    Public Function ArticuloSugerido_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloSugerido_Id As String, ByVal pSustituto_Id As String) As WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoArticuloSugerido = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TEco As TEcoArticuloSugerido
            _TEco = New TEcoArticuloSugerido(_Transaccion.Conexion)
            _TEco.Col.Emp_Id = pEmp_Id
            _TEco.Col.Articulo_Id = pArticuloSugerido_Id
            ' pArticuloSugerido_Id goes into Articulo_Id and pSustituto_Id into Sustituto_Id, so
            ' the first argument names the article, not an id of the suggestion.
            _TEco.Col.Sustituto_Id = pSustituto_Id
            If _TEco.ListKey Then
                R_TRegevento = _TEco.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
    '-----------------------------Empresa----------------------------------------------
#Region "ECO_EMPRESA"
#Region "INSERT_ECO_EMPRESA"
    Public Function Empresa_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoEmpresa) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Empresa As TEcoEmpresa
            _Empresa = New TEcoEmpresa(_Transaccion.Conexion)
            _Empresa.Col = pDatos
            If Not _Empresa.Insert Then
                _Error = _Empresa.MSG_Error
            Else
                ' Empresa_Id after Insert follows "ID:", for example "ID:1".
                _Error = "ID:" & _Empresa.Col.Empresa_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_EMPRESA"
    Public Function Empresa_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoEmpresa) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Empresa As TEcoEmpresa
            _Empresa = New TEcoEmpresa(_Transaccion.Conexion)
            _Empresa.Col = pDatos
            ' The company record from the caller replaces Col before Modify.
            If Not _Empresa.Modify() Then
                _Error = _Empresa.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_EMPRESA"
    Public Function Empresa_Delete(ByVal pConexion As String, ByVal pEmpresa_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Empresa As TEcoEmpresa
            _Empresa = New TEcoEmpresa(_Transaccion.Conexion)
            ' A company is keyed by Empresa_Id alone. No Emp_Id is set, unlike the per-company
            ' tables above.
            _Empresa.Col.Empresa_Id = pEmpresa_Id
            If Not _Empresa.Remove Then
                _Error = _Empresa.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_EMPRESA"
#Region "OBTENER_UN_ECO_EMPRESA"
    Public Function Empresa_ListKey(ByVal pConexion As String, ByVal pEmpresa_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoEmpresa
        Dim R_TREmpresa As WELVAVEX.AccesoTablas.TRegEcoEmpresa = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Empresa As TEcoEmpresa
            _Empresa = New TEcoEmpresa(_Transaccion.Conexion)
            _Empresa.Col.Empresa_Id = pEmpresa_Id
            ' On success the loaded company is the Col returned. Otherwise the Nothing set at the
            ' start stays.
            If _Empresa.ListKey Then
                R_TREmpresa = _Empresa.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TREmpresa
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Empresa_List(ByVal pConexion As String) As List(Of TRegEcoEmpresa)
        Dim lEmpresa As List(Of TRegEcoEmpresa) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Empresa As TEcoEmpresa
            _Empresa = New TEcoEmpresa(_Transaccion.Conexion)
            ' Lista is called with no argument and no field set on Col, so this method applies no
            ' company filter.
            lEmpresa = _Empresa.Lista
        End If
        _Transaccion.Conexion.Close()
        Return lEmpresa
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
    ''' <summary>
    ''' This overload takes the user record instead of a key. pUsuario.Llave is validated, and the
    ''' user is set on the table before List runs. Errors come back inside a DataSet built by
    ''' GenereDSError.
    ''' </summary>
    Public Function Empresa_List(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As DataSet
        Dim _Data As DataSet = Nothing
        If ValidarConexion(pUsuario.Llave) Then
            Dim _Tabla As TEcoEmpresa
            _Tabla = New TEcoEmpresa(_Transaccion.Conexion)
            ' The user record goes on the table before List runs, so List has the caller's user as
            ' well as the filter.
            _Tabla.Usuario = pUsuario
            ' On success the table's Data is returned as built by the table. On failure the
            ' message is wrapped by GenereDSError, so callers always get a DataSet back, never a
            ' string.
            If _Tabla.List(pParam) Then
                _Data = _Tabla.Data
            Else
                _Data = GenereDSError(_Tabla.MSG_Error)
            End If
        Else
            _Data = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return _Data
    End Function

#End Region
#End Region
#End Region

    '________________________ WISH LIST ________________________

#Region "WishList"


    ''' <summary>
    ''' Returns "ID:" plus the cart number on success, or MSG_Error on failure. A rejected key
    ''' leaves the result empty.
    ''' </summary>
    Public Function Crear_Carrito_WishList(ByVal pConexion As String, ByVal pCarrito As TRegEcoCarrito) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TComecarcComprobante As TEcoCarrito
            _TComecarcComprobante = New TEcoCarrito(_Transaccion.Conexion)


            ' The caller's cart record is handed over whole. The cart number after "ID:" is read
            ' from Col.Carrito after Insert, for example "ID:880".
            _TComecarcComprobante.Col = pCarrito
            If Not _TComecarcComprobante.Insert() Then
                _Error = _TComecarcComprobante.MSG_Error
            Else
                _Error = "ID:" & _TComecarcComprobante.Col.Carrito
            End If
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' Returns an empty string on success, or MSG_Error.
    ''' </summary>
    Public Function Agregar_Articulo_Carrito_WishList(ByVal pConexion As String, ByVal pCarritoDetalle As TRegEcoCarritoDetalle) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TecoCarritoDetalle As TEcoCarritoDetalle
            _TecoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)

            _TecoCarritoDetalle.Col = pCarritoDetalle
            ' The detail table's insert call is Insertar, not Insert. Its failure text is the
            ' result, and success leaves it empty.
            If Not _TecoCarritoDetalle.Insertar() Then
                _Error = _TecoCarritoDetalle.MSG_Error

            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' Lists the member's wish-list carts for the given company and branch. Returns Nothing on a
    ''' rejected key.
    ''' </summary>
    Public Function Consultar_Tiene_Carrito_Wishlist_Socio(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pSocio As Long) As List(Of TRegEcoCarrito)
        Dim _datos As List(Of TRegEcoCarrito) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TComecarcComprobante As TEcoCarrito
            _TComecarcComprobante = New TEcoCarrito(_Transaccion.Conexion)
            _TComecarcComprobante.Col.Empresa = pEmpresa
            _TComecarcComprobante.Col.Sucursal = pSucursal
            ' Company, branch and member go on Col under Empresa, Sucursal and Socio. The table
            ' call takes no arguments.
            _TComecarcComprobante.Col.Socio = pSocio

            _datos = _TComecarcComprobante.Consultar_Tiene_Carrito_Wishlist_Socio()
        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function
    ''' <summary>
    ''' A cart line is identified by the detail id, the cart and the article together.
    ''' </summary>
    Public Function Eliminar_Articulo_Carrito_WishList(ByVal pConexion As String, ByVal pID As Integer, ByVal pCarritoWish As Integer, ByVal pArticulo As String) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TecoCarritoDetalle As TEcoCarritoDetalle
            _TecoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TecoCarritoDetalle.Col.Detalle = pID
            _TecoCarritoDetalle.Col.Carrito = pCarritoWish
            ' Detail id, cart and article identify the one line that Remove deletes.
            _TecoCarritoDetalle.Col.Articulo = pArticulo
            If Not _TecoCarritoDetalle.Remove Then
                _Error = _TecoCarritoDetalle.MSG_Error

            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' Removes every line of the cart given by pCarritoWish.
    ''' </summary>
    Public Function Eliminar_ArticuEliminar_Carrito_Detallelo_Carrito_WishList(ByVal pConexion As String, ByVal pCarritoWish As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TecoCarritoDetalle As TEcoCarritoDetalle
            _TecoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)

            _TecoCarritoDetalle.Col.Carrito = pCarritoWish
            ' Only Col.Carrito is set, so Eliminar_Carrito_Detalle works from the cart number
            ' alone. Crea_Orden_Compra uses the same call to clear a cart after a sale.
            If Not _TecoCarritoDetalle.Eliminar_Carrito_Detalle() Then
                _Error = _TecoCarritoDetalle.MSG_Error

            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' Returns False only when the update runs and fails.
    ''' </summary>
    Public Function Actualizar_Cantidad_Detalle(ByVal pConexion As String, ByVal pID As Integer, ByVal pCarritoWish As Integer, ByVal pArticulo As String, ByVal pCantidad As Integer) As Boolean
        Dim _creado As Boolean = True
        If ValidarConexion(pConexion) Then
            Dim _TecoCarritoDetalle As TEcoCarritoDetalle
            _TecoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TecoCarritoDetalle.Col.Detalle = pID
            _TecoCarritoDetalle.Col.Carrito = pCarritoWish
            _TecoCarritoDetalle.Col.Articulo = pArticulo
            ' Cantidad carries the value to store for the line named by the three fields above,
            ' for example 3.
            _TecoCarritoDetalle.Col.Cantidad = pCantidad

            ' Only a False from the table changes the result. A rejected key leaves the True set
            ' at the start.
            If Not _TecoCarritoDetalle.Actualizar_Cantidad_Detalle() Then
                _creado = False

            End If
        End If
        _Transaccion.Conexion.Close()
        Return _creado
    End Function

    ''' <summary>
    ''' Moves the line from the wish list into the member's cart for that company and branch.
    ''' Returns True only when the move succeeds.
    ''' </summary>
    Public Function Cambiar_WishList_A_Carrito(ByVal pConexion As String, ByVal pID As Integer, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pSocio_Id As Long, ByVal pCarritoWish As Integer, ByVal pArticulo As String) As Boolean
        ' Starts False, so a rejected key and a failed move both return False.
        Dim _creado As Boolean = False
        If ValidarConexion(pConexion) Then
            Dim _TecoCarritoDetalle As TEcoCarritoDetalle
            _TecoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TecoCarritoDetalle.Col.Detalle = pID
            _TecoCarritoDetalle.Col.Carrito = pCarritoWish
            _TecoCarritoDetalle.Col.Articulo = pArticulo
            ' Company, branch and member go as arguments, while the line to move is identified by
            ' detail, cart and article on Col.
            If _TecoCarritoDetalle.Cambiar_WishList_A_Carrito(pEmp_Id, pSuc_Id, pSocio_Id) Then
                _creado = True

            End If
        End If
        _Transaccion.Conexion.Close()
        Return _creado
    End Function
    'Select _all
    Public Function Consultar_Carrito_Wishlist(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pCarritoWish As Integer) As List(Of TRegEcoCarritoDetalle)
        ' Starts as an empty list and is replaced by the lines of the cart for that company and
        ' branch.
        Dim dats As List(Of TRegEcoCarritoDetalle) = New List(Of TRegEcoCarritoDetalle)
        ' Replaced by Lista's result on an accepted key, so a Nothing from Lista does reach the
        ' caller. A rejected key returns the empty list.
        If ValidarConexion(pConexion) Then
            Dim _TEcoCarritoDetalle As TEcoCarritoDetalle
            _TEcoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TEcoCarritoDetalle.Col.Carrito = pCarritoWish
            ' Company and branch go as arguments, and the cart number travels on Col.Carrito.
            dats = _TEcoCarritoDetalle.Lista(pEmpresa, pSucursal)

        End If
        _Transaccion.Conexion.Close()
        Return dats
    End Function
    ''' <summary>
    ''' The result is assigned to the function name, so a rejected key leaves it at 0.
    ''' </summary>
    Public Function Calcular_Peso_Carrito(ByVal pConexion As String, ByVal pCarrito As Integer) As Double

        If ValidarConexion(pConexion) Then
            Dim _TEcoCarritoDetalle As TEcoCarritoDetalle
            _TEcoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TEcoCarritoDetalle.Col.Carrito = pCarrito
            ' The cart number is the only input. The weight that comes back can be passed to
            ' Calcular_Gastos_Envio as its pPeso.
            Calcular_Peso_Carrito = _TEcoCarritoDetalle.Calcular_Peso_Carrito

        End If
        ' The Close happens after the weight has been assigned to the function name, so the value
        ' survives the Close and is what the caller receives.
        _Transaccion.Conexion.Close()

    End Function
    Public Function Existe_Articulo_En_WishList(ByVal pConexion As String, ByVal pCarrito As Integer, pArticulo As String) As Boolean
        ' Starts at True, so a rejected key reports the article as already present.
        Dim existe As Boolean = True
        If ValidarConexion(pConexion) Then
            Dim _TEcoCarritoDetalle As TEcoCarritoDetalle
            _TEcoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TEcoCarritoDetalle.Col.Carrito = pCarrito
            _TEcoCarritoDetalle.Col.Articulo = pArticulo
            ' Cart and article on Col are the whole question. The table's Boolean replaces the
            ' True default.
            existe = _TEcoCarritoDetalle.Existe_Articulo_En_WishList

        End If
        _Transaccion.Conexion.Close()
        Return existe

    End Function
    ''' <summary>
    ''' Quantity of the article in the member's cart. Returns 0 on a rejected key.
    ''' </summary>
    Public Function Obtener_Cantidad_Detalle_Articulo_Carrito(ByVal pConexion As String, ByVal pSocio_Id As Long, pArticulo_Id As String, ByVal pSuc_Id As Integer) As Double
        Dim cant As Double = 0
        If ValidarConexion(pConexion) Then
            Dim _TEcoCarritoDetalle As TEcoCarritoDetalle
            _TEcoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            _TEcoCarritoDetalle.Col.Articulo = pArticulo_Id
            ' Only the article goes on Col. Branch and member go as arguments, and no company is
            ' set here.
            cant = _TEcoCarritoDetalle.Obtener_Cantidad_Detalle_Articulo_Carrito(pSuc_Id, pSocio_Id)

        End If
        _Transaccion.Conexion.Close()
        Return cant
    End Function
#End Region


    '________________________ Preguntas Frecuentes Articulo ________________________
#Region "ECO_PREGUNTAS_FRECUENTES"
#Region "INSERT_ECO_PREGUNTAS_FRECUENTES"
    Public Function PregFrecuentes_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoPregFrecuentes) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _PregFrecuentes As TEcoPregFrecuentes
            _PregFrecuentes = New TEcoPregFrecuentes(_Transaccion.Conexion)
            _PregFrecuentes.Col = pDatos
            If Not _PregFrecuentes.Insert Then
                _Error = _PregFrecuentes.MSG_Error
            Else
                ' PregFrec_Id after Insert follows "ID:", for example "ID:12".
                _Error = "ID:" & _PregFrecuentes.Col.PregFrec_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_PREGUNTAS_FRECUENTES"
    Public Function PregFrecuentes_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoPregFrecuentes) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _PregFrecuentes As TEcoPregFrecuentes
            _PregFrecuentes = New TEcoPregFrecuentes(_Transaccion.Conexion)
            _PregFrecuentes.Col = pDatos
            ' The question record from the caller is what Modify sees.
            If Not _PregFrecuentes.Modify() Then
                _Error = _PregFrecuentes.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_PREGUNTAS_FRECUENTES"
    Public Function PregFrecuentes_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPregFrecuentes_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _PregFrecuentes As TEcoPregFrecuentes
            _PregFrecuentes = New TEcoPregFrecuentes(_Transaccion.Conexion)
            _PregFrecuentes.Col.Emp_Id = pEmp_Id
            ' The delete key is company and question id, with no article.
            _PregFrecuentes.Col.PregFrec_Id = pPregFrecuentes_Id
            If Not _PregFrecuentes.Remove Then
                _Error = _PregFrecuentes.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_PREGUNTAS_FRECUENTES"
#Region "OBTENER_UN_ECO_PREGUNTAS_FRECUENTES"
    Public Function PregFrecuentes_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPregFrecuentes_Id As Integer, ByVal pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegEcoPregFrecuentes
        Dim R_TPreguntasFrecuentes As WELVAVEX.AccesoTablas.TRegEcoPregFrecuentes = Nothing
        If ValidarConexion(pConexion) Then
            Dim _PregFrecuentes As TEcoPregFrecuentes
            _PregFrecuentes = New TEcoPregFrecuentes(_Transaccion.Conexion)
            _PregFrecuentes.Col.Emp_Id = pEmp_Id
            _PregFrecuentes.Col.PregFrec_Id = pPregFrecuentes_Id
            ' The lookup key also includes the article, which the delete above does not set.
            _PregFrecuentes.Col.Articulo_Id = pArticulo_Id
            If _PregFrecuentes.ListKey Then
                R_TPreguntasFrecuentes = _PregFrecuentes.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TPreguntasFrecuentes
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function PregFrecuentes_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoPregFrecuentes)
        Dim lPregFrecuentes As List(Of TRegEcoPregFrecuentes) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _PregFrecuentes As TEcoPregFrecuentes
            _PregFrecuentes = New TEcoPregFrecuentes(_Transaccion.Conexion)
            ' Company and article go to Lista as arguments, so the questions come back for one
            ' article.
            lPregFrecuentes = _PregFrecuentes.Lista(pEmp_Id, pArticulo_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lPregFrecuentes
    End Function
#End Region
#End Region
#End Region
    '--------------------------- ECO_PARAMETRO ---------------------
#Region "ECO_PARAMETRO"
    ''' <summary>
    ''' Uses Param and Save rather than Col with Insert or Modify.
    ''' </summary>
    Public Function Eco_Parametro_Save(ByVal pConexion As String, ByVal pDatos As TRegEcoParametro) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Settings travel on Param rather than Col, since this table is driven through Param
            ' with Save and Load.
            _EcoParametro.Param = pDatos
            ' Save is the one write call here. This class has no separate insert and update
            ' methods for these settings.
            If Not _EcoParametro.Save Then
                _Error = _EcoParametro.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function Eco_Parametro_List(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim R_Eco_Param As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Returns Nothing when no settings load for the company and branch.
            If _EcoParametro.Load(pEmp_id, pSuc_id) Then
                ' Load fills Param from the company and branch arguments, and that Param is
                ' returned. A failed Load leaves Nothing.
                R_Eco_Param = _EcoParametro.Param

            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_Eco_Param
    End Function

    ''' <summary>
    ''' Each Consultar_Param method below returns the settings record for one company and branch, or
    ''' Nothing on a rejected key.
    ''' </summary>
    Public Function Consultar_Param_Suc_Bod(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing

        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' There is no Load step and no Boolean to check. The table method returns the record,
            ' which may be Nothing, and it is passed on unchanged.
            pParam = _EcoParametro.Consultar_Param_Suc_Bod(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function

    Public Function Consultar_Param_Cliente_CallCenter(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Company and branch go as arguments. The record is returned as the table gives it.
            pParam = _EcoParametro.Consultar_Param_Cliente_CallCenter(pEmp_Id, pSuc_Id)

        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function

    Public Function Consultar_Param_Metodos_Pagos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Same pattern as Consultar_Param_Suc_Bod, calling the payment-method variant of the
            ' table method.
            pParam = _EcoParametro.Consultar_Param_Metodos_Pagos(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function
    Public Function Consultar_Param_Entrega_Devoluciones(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Company and branch as arguments; the returned record goes straight to the caller.
            pParam = _EcoParametro.Consultar_Param_Entrega_Devoluciones(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function
    Public Function Consultar_Param_Politicas_Privacidad(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' The record comes back directly from the table, with no MSG_Error read.
            pParam = _EcoParametro.Consultar_Param_Politicas_Privacidad(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function
    Public Function Consultar_Param_Terminos_Condiciones(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Company and branch as arguments; the result is passed on unchecked.
            pParam = _EcoParametro.Consultar_Param_Terminos_Condiciones(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function
    Public Function Consultar_Param_Politicas_Cookies(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Same pattern as the other Consultar_Param methods; only the table method differs.
            pParam = _EcoParametro.Consultar_Param_Politicas_Cookies(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function

    Public Function Consultar_Param_Politicas_FAQ(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametro
        Dim pParam As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' The record, or Nothing, is handed to the caller unchanged.
            pParam = _EcoParametro.Consultar_Param_Politicas_FAQ(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function
    ''' <summary>
    ''' Returns an empty string on a rejected key.
    ''' </summary>
    Public Function Consultar_Url_App(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String
        Dim pParam As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoParametro As TEcoParametro
            _EcoParametro = New TEcoParametro(_Transaccion.Conexion)
            ' Eco_Url_App returns the text directly. It replaces the empty default only when the
            ' key is accepted.
            pParam = _EcoParametro.Eco_Url_App(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return pParam
    End Function

#End Region

    '********************************** ECOMMERCE PARAMETRO EMPRESA *****************************
#Region "ECO_PARAMETRO EMPRESA"
    ''' <summary>
    ''' Company-level settings, keyed by company only.
    ''' </summary>
    Public Function Eco_ParametroEmpresa_Save(ByVal pConexion As String, ByVal pDatos As TRegEcoParametroEmpresa) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoParametroEmpresa As TEcoParametroEmpresa
            _EcoParametroEmpresa = New TEcoParametroEmpresa(_Transaccion.Conexion)
            ' Company settings also travel on Param and are written with Save.
            _EcoParametroEmpresa.Param = pDatos
            If Not _EcoParametroEmpresa.Save Then
                _Error = _EcoParametroEmpresa.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function Eco_ParametroEmpresa_List(ByVal pConexion As String, ByVal pEmp_id As Integer) As WELVAVEX.AccesoTablas.TRegEcoParametroEmpresa
        Dim R_Eco_ParamEmpresa As WELVAVEX.AccesoTablas.TRegEcoParametroEmpresa = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoParametroEmpresa As TEcoParametroEmpresa
            _EcoParametroEmpresa = New TEcoParametroEmpresa(_Transaccion.Conexion)
            ' Load takes the company alone, with no branch, which sets this apart from
            ' Eco_Parametro_List.
            If _EcoParametroEmpresa.Load(pEmp_id) Then
                R_Eco_ParamEmpresa = _EcoParametroEmpresa.Param

            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_Eco_ParamEmpresa
    End Function
#End Region


#Region "ECO_GASTO_ENVIO"
#Region "INSERT_ECO_GASTO_ENVIO"
    Public Function GastoEnvio_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoGastoEnvio) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            _GastoEnvio.Col = pDatos
            If Not _GastoEnvio.Insert Then
                _Error = _GastoEnvio.MSG_Error
            Else
                ' Gasto_Id after Insert follows "ID:". Calcular_Gastos_Envio and the Nivel2 link
                ' methods take that number.
                _Error = "ID:" & _GastoEnvio.Col.Gasto_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_GASTO_ENVIO"
    Public Function GastoEnvio_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoGastoEnvio) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            _GastoEnvio.Col = pDatos
            ' The cost record from the caller replaces Col before Modify.
            If Not _GastoEnvio.Modify() Then
                _Error = _GastoEnvio.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_GASTO_ENVIO"
    ''' <summary>
    ''' Shipping costs are keyed by Gasto_Id alone, with no company.
    ''' </summary>
    Public Function GastoEnvio_Delete(ByVal pConexion As String, ByVal pGasto_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            ' Gasto_Id is the only field set before Remove.
            _GastoEnvio.Col.Gasto_Id = pGasto_Id
            If Not _GastoEnvio.Remove Then
                _Error = _GastoEnvio.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_GASTO_ENVIO"
#Region "OBTENER_UN_ECO_GASTO_ENVIO"
    Public Function GastoEnvio_ListKey(ByVal pConexion As String, ByVal pGasto_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoGastoEnvio
        Dim R_TREmp As WELVAVEX.AccesoTablas.TRegEcoGastoEnvio = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            _GastoEnvio.Col.Gasto_Id = pGasto_Id
            ' The loaded cost comes back in the Col that held Gasto_Id.
            If _GastoEnvio.ListKey Then
                R_TREmp = _GastoEnvio.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TREmp
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    ''' <summary>
    ''' Lists every shipping cost with no company filter.
    ''' </summary>
    Public Function GastoEnvio_List(ByVal pConexion As String) As List(Of TRegEcoGastoEnvio)
        Dim lGastoEnvio As List(Of TRegEcoGastoEnvio) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            ' Lista is called with no argument and nothing set on Col.
            lGastoEnvio = _GastoEnvio.Lista
        End If
        _Transaccion.Conexion.Close()
        Return lGastoEnvio
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function GastoEnvio_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoGastoEnvio)
        Dim lGastoEnvio As List(Of TRegEcoGastoEnvio) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            ' pParam alone drives this list.
            lGastoEnvio = _GastoEnvio.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lGastoEnvio
    End Function
#End Region
#End Region
#End Region
#End Region

    ''' <summary>
    ''' Costs that apply to a location given by its first two levels.
    ''' </summary>
    Public Function Consultar_Gastos_Por_Niveles(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNivelUno As Integer, ByVal pNivelDos As Integer) As List(Of TRegEcoGastoEnvio)
        Dim lGastoEnvio As List(Of TRegEcoGastoEnvio) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvio As TEcoGastoEnvio
            _GastoEnvio = New TEcoGastoEnvio(_Transaccion.Conexion)
            ' Company and both levels go as arguments. For example, company 1 with level one 2 and
            ' level two 5 asks for the costs set for that place.
            lGastoEnvio = _GastoEnvio.Consultar_Gastos_Por_Niveles(pEmp_Id, pNivelUno, pNivelDos)
        End If
        _Transaccion.Conexion.Close()
        Return lGastoEnvio
    End Function
    '----------------------------------   GASTO POR ARTICULOS ----------------------------

    '------------------------- ECO_GASTO_ENVIO_X_ARTICULO--------------------------

#Region "ECO_GASTO_ENVIO"
#Region "INSERT_ECO_GASTO_ENVIO"
    ''' <summary>
    ''' On success this returns an empty string rather than an "ID:" value.
    ''' </summary>
    Public Function GastoEnvioXArticulo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoGastoEnvioXArticulo) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXArticulo As TEcoGastoEnvioXArticulo
            _GastoEnvioXArticulo = New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            _GastoEnvioXArticulo.Col = pDatos
            If Not _GastoEnvioXArticulo.Insert Then
                _Error = _GastoEnvioXArticulo.MSG_Error
            Else
                _Error = ""
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_GASTO_ENVIO"
    Public Function GastoEnvioXArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoGastoEnvioXArticulo) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXArticulo As TEcoGastoEnvioXArticulo
            _GastoEnvioXArticulo = New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            _GastoEnvioXArticulo.Col = pDatos
            ' The caller's record is what Modify sees; its failure text becomes the result.
            If Not _GastoEnvioXArticulo.Modify() Then
                _Error = _GastoEnvioXArticulo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_GASTO_ENVIO"
    Public Function GastoEnvioXArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGasto_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXArticulo As TEcoGastoEnvioXArticulo
            _GastoEnvioXArticulo = New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            _GastoEnvioXArticulo.Col.Emp_Id = pEmp_Id
            _GastoEnvioXArticulo.Col.Gasto_Id = pGasto_Id
            ' Company, cost id and article together form the delete key, three fields where the
            ' ListKey below uses two.
            _GastoEnvioXArticulo.Col.Articulo_Id = pArticulo_Id
            If Not _GastoEnvioXArticulo.Remove Then
                _Error = _GastoEnvioXArticulo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_GASTO_ENVIO"
#Region "OBTENER_UN_ECO_GASTO_ENVIO"
    ''' <summary>
    ''' The lookup key is the company and the article; the cost id plays no part in it.
    ''' </summary>
    Public Function GastoEnvioXArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXArticulo
        Dim R_TRArt As WELVAVEX.AccesoTablas.TRegEcoGastoEnvioXArticulo = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXArticulo As TEcoGastoEnvioXArticulo
            _GastoEnvioXArticulo = New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            _GastoEnvioXArticulo.Col.Emp_Id = pEmp_Id
            _GastoEnvioXArticulo.Col.Articulo_Id = pArticulo_Id
            ' Company and article on Col are the whole lookup key.
            If _GastoEnvioXArticulo.ListKey Then
                R_TRArt = _GastoEnvioXArticulo.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRArt
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function GastoEnvioXArticulo_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticuloId As String) As List(Of TRegEcoGastoEnvioXArticulo)
        Dim lGastoEnvioXArticulo As List(Of TRegEcoGastoEnvioXArticulo) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXArticulo As TEcoGastoEnvioXArticulo
            _GastoEnvioXArticulo = New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            ' Company and article go to Lista as arguments.
            lGastoEnvioXArticulo = _GastoEnvioXArticulo.Lista(pEmp_Id, pArticuloId)
        End If
        _Transaccion.Conexion.Close()
        Return lGastoEnvioXArticulo
    End Function
#End Region
#End Region
#End Region

    ''' <summary>
    ''' Shipping cost for a weight under one cost id, for example the total from
    ''' Calcular_Peso_Carrito. Returns 0 on a rejected key.
    ''' </summary>
    Public Function Calcular_Gastos_Envio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGasto_Id As Integer, ByVal pPeso As Double) As Double
        Dim costo As Double = 0
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXArticulo As TEcoGastoEnvioXArticulo
            _GastoEnvioXArticulo = New TEcoGastoEnvioXArticulo(_Transaccion.Conexion)
            _GastoEnvioXArticulo.Col.Emp_Id = pEmp_Id
            _GastoEnvioXArticulo.Col.Gasto_Id = pGasto_Id
            ' Company and cost id travel on Col and the weight goes as the argument. A cart of 4.5
            ' from Calcular_Peso_Carrito asks for the cost of 4.5 under that Gasto_Id.
            costo = _GastoEnvioXArticulo.Calcular_Gastos_Envio(pPeso)
        End If
        _Transaccion.Conexion.Close()
        Return costo
    End Function

#Region "ECO_TIPOTARJETA"
#Region "INSERT_ECO_TIPOTARJETA"
    Public Function TipoTarjeta_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoTipoTarjeta) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            _TipoTarjeta.Col = pDatos
            If Not _TipoTarjeta.Insert Then
                _Error = _TipoTarjeta.MSG_Error
            Else
                ' Tipo_Id after Insert follows "ID:", for example "ID:2".
                _Error = "ID:" & _TipoTarjeta.Col.Tipo_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_TIPOTARJETA"
    Public Function TipoTarjeta_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoTipoTarjeta) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            _TipoTarjeta.Col = pDatos
            ' The card type record from the caller is what Modify sees.
            If Not _TipoTarjeta.Modify() Then
                _Error = _TipoTarjeta.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_TIPOTARJETA"
    Public Function TipoTarjeta_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoTarjeta_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            _TipoTarjeta.Col.Emp_Id = pEmp_Id
            ' pTipoTarjeta_Id goes into Tipo_Id, the field that TipoTarjeta_Insert reports.
            _TipoTarjeta.Col.Tipo_Id = pTipoTarjeta_Id
            If Not _TipoTarjeta.Remove Then
                _Error = _TipoTarjeta.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_TIPOTARJETA"
#Region "OBTENER_UN_ECO_TIPOTARJETA"
    Public Function TipoTarjeta_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoTarjeta_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoTipoTarjeta
        Dim R_TrTarjeta As WELVAVEX.AccesoTablas.TRegEcoTipoTarjeta = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            _TipoTarjeta.Col.Emp_Id = pEmp_Id
            _TipoTarjeta.Col.Tipo_Id = pTipoTarjeta_Id
            ' On success the loaded card type is the Col returned.
            If _TipoTarjeta.ListKey Then
                R_TrTarjeta = _TipoTarjeta.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TrTarjeta
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    ''' <summary>
    ''' Only the active card types of the company.
    ''' </summary>
    Public Function TipoTarjeta_List_Activas(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoTipoTarjeta)
        Dim lTipoTarjeta As List(Of TRegEcoTipoTarjeta) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            ' The company goes as an argument to Lista_Activas, not on Col.
            lTipoTarjeta = _TipoTarjeta.Lista_Activas(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lTipoTarjeta
    End Function
    Public Function TipoTarjeta_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoTipoTarjeta)
        Dim lTipoTarjeta As List(Of TRegEcoTipoTarjeta) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            ' Same shape as TipoTarjeta_List_Activas, but calls Lista, so inactive types are not
            ' filtered here.
            lTipoTarjeta = _TipoTarjeta.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lTipoTarjeta
    End Function
#End Region
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function TipoTarjeta_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoTipoTarjeta)
        Dim lTipoTarjeta As List(Of TRegEcoTipoTarjeta) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _TipoTarjeta As TEcoTipoTarjeta
            _TipoTarjeta = New TEcoTipoTarjeta(_Transaccion.Conexion)
            ' pParam carries every criterion.
            lTipoTarjeta = _TipoTarjeta.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lTipoTarjeta
    End Function
#End Region
#End Region
#End Region
#End Region

#Region "GastoEnvio_Nivel2"
#Region "INSERT_ECO_GASTOENVIONIVEL2"
    Public Function GastoEnvioXNivel2_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoGastoEnvioXNivel2) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXNivel2 As TEcoGastoEnvioXNivel2
            _GastoEnvioXNivel2 = New TEcoGastoEnvioXNivel2(_Transaccion.Conexion)
            _GastoEnvioXNivel2.Col = pDatos
            ' The link record from the caller replaces Col before Insert.
            If Not _GastoEnvioXNivel2.Insert Then
                _Error = _GastoEnvioXNivel2.MSG_Error
            Else
                ' The row has a composite key and no single id, so success always returns "ID:0".
                _Error = "ID:" & 0
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_GASTOENVIONIVEL2"
    ''' <summary>
    ''' Deletes by the four-part key: company, cost, level one and level two.
    ''' </summary>
    Public Function GastoEnvioXNivel2_Delete(ByVal pConexion As String, pEmp_Id As Integer, ByVal pGasto_Id As Integer, ByVal pNivel1_Id As Integer, ByVal pNivel2_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXNivel2 As TEcoGastoEnvioXNivel2
            _GastoEnvioXNivel2 = New TEcoGastoEnvioXNivel2(_Transaccion.Conexion)
            _GastoEnvioXNivel2.Col.Emp_Id = pEmp_Id
            _GastoEnvioXNivel2.Col.Gasto_Id = pGasto_Id
            _GastoEnvioXNivel2.Col.Nivel1_Id = pNivel1_Id
            _GastoEnvioXNivel2.Col.Nivel2_Id = pNivel2_Id
            ' All four key parts are set before Remove, so a caller must know both levels as well
            ' as the cost id.
            If Not _GastoEnvioXNivel2.Remove Then
                _Error = _GastoEnvioXNivel2.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_GASTO_ENVIO"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function GastoEnvioXNivel2_List(ByVal pConexion As String, pEmp_Id As Integer, ByVal pGasto_Id As Integer) As List(Of TRegEcoGastoEnvioXNivel2)
        Dim lGastoEnvioXNivel2 As List(Of TRegEcoGastoEnvioXNivel2) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _GastoEnvioXNivel2 As TEcoGastoEnvioXNivel2
            _GastoEnvioXNivel2 = New TEcoGastoEnvioXNivel2(_Transaccion.Conexion)
            ' Company and cost id go to Lista as arguments, giving the level links of one cost.
            lGastoEnvioXNivel2 = _GastoEnvioXNivel2.Lista(pEmp_Id, pGasto_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lGastoEnvioXNivel2
    End Function
#End Region
#End Region
#End Region


#Region "ECO_NIVEL1"
#Region "INSERT_ECO_NIVEL1"
    Public Function Nivel1_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoNivel1) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Nivel1 As TEcoNivel1
            _Nivel1 = New TEcoNivel1(_Transaccion.Conexion)
            _Nivel1.Col = pDatos
            If Not _Nivel1.Insert Then
                _Error = _Nivel1.MSG_Error
            Else
                ' Nivel1_Id after Insert follows "ID:", for example "ID:4".
                _Error = "ID:" & _Nivel1.Col.Nivel1_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_NIVEL1"
    Public Function Nivel1_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoNivel1) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Nivel1 As TEcoNivel1
            _Nivel1 = New TEcoNivel1(_Transaccion.Conexion)
            _Nivel1.Col = pDatos
            ' The caller's record is what Modify sees.
            If Not _Nivel1.Modify() Then
                _Error = _Nivel1.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_NIVEL1"
    Public Function Nivel1_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, pNivel1_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Nivel1 As TEcoNivel1
            _Nivel1 = New TEcoNivel1(_Transaccion.Conexion)
            _Nivel1.Col.Emp_Id = pEmp_Id
            _Nivel1.Col.Nivel1_Id = pNivel1_Id
            ' Company and Nivel1_Id form the delete key.
            If Not _Nivel1.Remove Then
                _Error = _Nivel1.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_NIVEL1"
#Region "OBTENER_UN_ECO_NIVEL1"
    Public Function Nivel1_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNivel1_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoNivel1
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoNivel1 = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Nivel1 As TEcoNivel1
            _Nivel1 = New TEcoNivel1(_Transaccion.Conexion)
            _Nivel1.Col.Emp_Id = pEmp_Id
            _Nivel1.Col.Nivel1_Id = pNivel1_Id
            ' ListKey loads into the Col that carries company and Nivel1_Id.
            If _Nivel1.ListKey Then
                R_TRegevento = _Nivel1.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
    Public Function Nivel1_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoNivel1)
        Dim lNivel1 As List(Of TRegEcoNivel1) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Nivel1 As TEcoNivel1
            _Nivel1 = New TEcoNivel1(_Transaccion.Conexion)
            ' The company goes as an argument to Lista.
            lNivel1 = _Nivel1.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lNivel1
    End Function
#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Nivel1_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoNivel1)
        Dim lNivel1 As List(Of TRegEcoNivel1) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Nivel1 As TEcoNivel1
            _Nivel1 = New TEcoNivel1(_Transaccion.Conexion)
            ' pParam alone drives this list.
            lNivel1 = _Nivel1.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lNivel1
    End Function
#End Region
#End Region
#End Region
#End Region
#Region "ECO_NIVEL2"
#Region "INSERT_ECO_NIVEL2"
    Public Function Nivel2_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoNivel2) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Nivel2 As TEcoNivel2
            _Nivel2 = New TEcoNivel2(_Transaccion.Conexion)
            _Nivel2.Col = pDatos
            If Not _Nivel2.Insert Then
                _Error = _Nivel2.MSG_Error
            Else
                ' Nivel2_Id after Insert follows "ID:". The level one it belongs to travels inside
                ' pDatos.
                _Error = "ID:" & _Nivel2.Col.Nivel2_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_NIVEL2"
    Public Function Nivel2_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoNivel2) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Nivel2 As TEcoNivel2
            _Nivel2 = New TEcoNivel2(_Transaccion.Conexion)
            _Nivel2.Col = pDatos
            ' The caller's record is what Modify sees.
            If Not _Nivel2.Modify() Then
                _Error = _Nivel2.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_NIVEL2"
    Public Function Nivel2_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNivel2_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Nivel2 As TEcoNivel2
            _Nivel2 = New TEcoNivel2(_Transaccion.Conexion)
            _Nivel2.Col.Emp_Id = pEmp_Id
            ' Delete uses company and Nivel2_Id only, while Nivel2_ListKey also sets Nivel1_Id.
            _Nivel2.Col.Nivel2_Id = pNivel2_Id
            If Not _Nivel2.Remove Then
                _Error = _Nivel2.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_NIVEL2"
#Region "OBTENER_UN_ECO_NIVEL2"
    ''' <summary>
    ''' A level two record is found by its own id together with its level one id.
    ''' </summary>
    Public Function Nivel2_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pNivel2_Id As Integer, ByVal pNivel1Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoNivel2
        Dim R_TRegevento As WELVAVEX.AccesoTablas.TRegEcoNivel2 = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Nivel2 As TEcoNivel2
            _Nivel2 = New TEcoNivel2(_Transaccion.Conexion)
            _Nivel2.Col.Emp_Id = pEmp_Id
            _Nivel2.Col.Nivel2_Id = pNivel2_Id
            _Nivel2.Col.Nivel1_Id = pNivel1Id
            ' All three ids are set before ListKey loads into the same Col.
            If _Nivel2.ListKey Then
                R_TRegevento = _Nivel2.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRegevento
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    ''' <summary>
    ''' Lists the level two entries under one level one.
    ''' </summary>
    Public Function Nivel2_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, pNivel1_Id As Integer) As List(Of TRegEcoNivel2)
        Dim lNivel2 As List(Of TRegEcoNivel2) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Nivel2 As TEcoNivel2
            _Nivel2 = New TEcoNivel2(_Transaccion.Conexion)
            ' Company and level one go to Lista as arguments.
            lNivel2 = _Nivel2.Lista(pEmp_Id, pNivel1_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lNivel2
    End Function
#End Region
#End Region
    Public Function Nivel2_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoNivel2)
        Dim lNivel2 As List(Of TRegEcoNivel2) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Nivel2 As TEcoNivel2
            _Nivel2 = New TEcoNivel2(_Transaccion.Conexion)
            ' pParam carries every criterion for this list.
            lNivel2 = _Nivel2.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lNivel2
    End Function
#End Region
#Region "ECO_SUCURSAL"
#Region "INSERT_ECO_SUCURSAL"
    Public Function Sucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoSucursal) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            _Sucursal.Col = pDatos
            If Not _Sucursal.Insert Then
                _Error = _Sucursal.MSG_Error
            Else
                ' Suc_Id after Insert follows "ID:", for example "ID:3". That branch number is
                ' what the per-branch methods above take as pSuc_Id.
                _Error = "ID:" & _Sucursal.Col.Suc_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "UPDATE_ECO_SUCURSAL"
    Public Function Sucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoSucursal) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            _Sucursal.Col = pDatos
            ' The branch record from the caller is what Modify sees.
            If Not _Sucursal.Modify() Then
                _Error = _Sucursal.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "DELETE_ECO_SUCURSAL"
    Public Function Sucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSucursal_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            _Sucursal.Col.Emp_Id = pEmp_Id
            _Sucursal.Col.Suc_Id = pSucursal_Id
            ' Company and Suc_Id form the delete key.
            If Not _Sucursal.Remove Then
                _Error = _Sucursal.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region

#Region "SELECT_ECO_SUCURSAL"

#Region "OBTENER_UN_ECO_SUCURSAL"
    Public Function Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSucursal_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoSucursal
        Dim R_TRSuc As WELVAVEX.AccesoTablas.TRegEcoSucursal = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            _Sucursal.Col.Emp_Id = pEmp_Id
            _Sucursal.Col.Suc_Id = pSucursal_Id
            ' On success the loaded branch is the Col returned.
            If _Sucursal.ListKey Then
                R_TRSuc = _Sucursal.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRSuc
    End Function
#End Region

#Region "OBTENER_LISTA_PAGINADA"
    Public Function Sucursal_List(ByVal pConexion As String, ByVal pEmp_Id As Integer) As List(Of TRegEcoSucursal)
        Dim lSucursal As List(Of TRegEcoSucursal) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            ' The company goes to Lista as an argument.
            lSucursal = _Sucursal.Lista(pEmp_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lSucursal
    End Function
#End Region

#Region "TRADUCCION SEGURIDAD"
#Region "OBTENER_LISTA_PAGINADA"
    Public Function Sucursal_ListFiltro(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoSucursal)
        Dim lSucursal As List(Of TRegEcoSucursal) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            ' pParam alone drives this list.
            lSucursal = _Sucursal.ListFiltro(pParam)
        End If
        _Transaccion.Conexion.Close()
        Return lSucursal
    End Function
#End Region
#End Region
#End Region
#End Region

    ''' <summary>
    ''' Branch data for the app. The record is returned directly, or Nothing on a rejected key.
    ''' </summary>
    Public Function Sucursal_ListaSuc_App(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer) As WELVAVEX.AccesoTablas.TRegEcoSucursal
        Dim R_Suc As WELVAVEX.AccesoTablas.TRegEcoSucursal = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Sucursal As TEcoSucursal
            _Sucursal = New TEcoSucursal(_Transaccion.Conexion)
            ' Company and branch go as arguments, and the table returns the record itself, with no
            ' Boolean to check.
            R_Suc = _Sucursal.ListaSucursalApp(pEmpresa, pSucursal)
        End If
        _Transaccion.Conexion.Close()
        Return R_Suc
    End Function


#Region "ECO_ARTICULO_X_SUCURSAL"
    Public Function ArticuloXSucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloXSucursal) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _ArticuloXSucursal As TEcoArticuloXSucursal
            _ArticuloXSucursal = New TEcoArticuloXSucursal(_Transaccion.Conexion)
            _ArticuloXSucursal.Col = pDatos
            ' The link record from the caller replaces Col. A failure returns MSG_Error with no
            ' prefix.
            If Not _ArticuloXSucursal.Insert Then
                _Error = _ArticuloXSucursal.MSG_Error
            Else
                ' Returns the article id after "ID:".
                _Error = "ID:" & _ArticuloXSucursal.Col.Articulo_Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function ArticuloXSucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoArticuloXSucursal) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _ArticuloXSucursal As TEcoArticuloXSucursal
            _ArticuloXSucursal = New TEcoArticuloXSucursal(_Transaccion.Conexion)
            _ArticuloXSucursal.Col = pDatos
            ' The caller's record is what Modify sees.
            If Not _ArticuloXSucursal.Modify() Then
                _Error = _ArticuloXSucursal.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    ''' <summary>
    ''' The key is the company, the article and the branch.
    ''' </summary>
    Public Function ArticuloXSucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSuc_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _ArticuloXSucursal As TEcoArticuloXSucursal
            _ArticuloXSucursal = New TEcoArticuloXSucursal(_Transaccion.Conexion)
            _ArticuloXSucursal.Col.Emp_Id = pEmp_Id
            _ArticuloXSucursal.Col.Articulo_Id = pArticulo_Id
            _ArticuloXSucursal.Col.Suc_Id = pSuc_Id
            If Not _ArticuloXSucursal.Remove Then
                _Error = _ArticuloXSucursal.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
    Public Function ArticuloXSucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSuc_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoArticuloXSucursal
        Dim R_TRArtXSuc As WELVAVEX.AccesoTablas.TRegEcoArticuloXSucursal = Nothing
        If ValidarConexion(pConexion) Then
            Dim _ArticuloXSucursal As TEcoArticuloXSucursal
            _ArticuloXSucursal = New TEcoArticuloXSucursal(_Transaccion.Conexion)
            _ArticuloXSucursal.Col.Emp_Id = pEmp_Id
            _ArticuloXSucursal.Col.Articulo_Id = pArticulo_Id
            ' Company, article and branch are all set before ListKey, matching the three-part key
            ' of the delete above.
            _ArticuloXSucursal.Col.Suc_Id = pSuc_Id
            If _ArticuloXSucursal.ListKey Then
                R_TRArtXSuc = _ArticuloXSucursal.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRArtXSuc
    End Function


    Public Function ArticuloXSucursal_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoArticuloXSucursal)
        Dim lArticuloXSucursal As List(Of TRegEcoArticuloXSucursal) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _ArticuloXSucursal As TEcoArticuloXSucursal
            _ArticuloXSucursal = New TEcoArticuloXSucursal(_Transaccion.Conexion)
            ' Company and branch go to Lista as arguments.
            lArticuloXSucursal = _ArticuloXSucursal.Lista(pEmp_Id, pSuc_Id)
        End If
        _Transaccion.Conexion.Close()
        Return lArticuloXSucursal
    End Function
#End Region



#Region "ECOMMERCE_CREAR_ORDEN_EXPRESS"
    ''' <summary>
    ''' Maps a sale that has just been written to a delivery order. It returns Nothing on any
    ''' exception instead of throwing, so the caller must check the result.
    ''' </summary>
    Private Function CrearOrdenExpress(ByVal pEncabezado As TRegEcoVentaEncabezado, ByVal pDetalle As List(Of TRegEcoVentaDetalle), ByVal pPago As TRegEcoVentaPago, ByVal pTelefono As String, ByVal pGastoEnvio As String, ByVal pParamSuc As TRegEcoParametro, ByVal pMontoEnvio As Double, ByVal pOrdenEcommerce As Long, ByVal pNivel1_Nombre As String, ByVal pNivel2_Nombre As String, ByVal pNivel3_Nombre As String, ByVal pNivel4_Nombre As String, ByVal pNombreCliente As String) As TRegExpOrden
        ' Declared outside the Try so that the Catch can reset it and the single Return serves
        ' both paths.
        Dim pOrdenExp As TRegExpOrden = Nothing
        Try
            ' A new order record is built on each call. Crea_Orden_Compra replaces its own
            ' placeholder record with this return value.
            pOrdenExp = New TRegExpOrden
            pOrdenExp.Emp_Id = pEncabezado.Emp_id
            ' Company and branch come from the sale header, so the delivery order carries the same
            ' company and branch as the sale.
            pOrdenExp.Suc_Id = pEncabezado.Suc_id

            ' Call center, customer and zone come from the branch parameters, not from the buyer.
            ' The buyer's name goes only into Cliente_Nombre.
            pOrdenExp.CallCenter_Id = pParamSuc.Call_Center
            ' Cliente_Id is the branch's configured customer, so every order from a given branch
            ' carries the same Cliente_Id whoever is buying.
            pOrdenExp.Cliente_Id = pParamSuc.Cliente_Id
            pOrdenExp.Cliente_Nombre = pNombreCliente
            ' The shipping amount is stored as passed in, with nothing added or rounded here.
            pOrdenExp.Monto_Envio = pMontoEnvio
            ' Total is the payment amount as charged, not a sum of the detail lines. The shipping
            ' amount is passed in separately as pMontoEnvio.
            pOrdenExp.Total = pPago.Monto
            pOrdenExp.Pago_NumTarjeta = pPago.Referencia1
            ' The card reference and card type are copied from the payment record unchanged.
            pOrdenExp.Pago_Tarjeta_Id = pPago.TipoTarjeta
            ' Links the delivery order back to the store sale. For example: "Orden EC: 1542 -
            ' Tel:88887777 - Envío:Normal".
            pOrdenExp.Observacion = "Orden EC: " & pOrdenEcommerce & " - Tel:" & pTelefono & " - Envío:" & pGastoEnvio

            ' The list created here is replaced by the Select result that follows. An empty
            ' pDetalle gives an empty DetalleOrden rather than an error.
            Dim lOrdenDet As List(Of TRegExpOrdenDetalle) = New List(Of TRegExpOrdenDetalle)
            ' Each sale line becomes one delivery line, with Cantidad converted to Double. A null
            ' pDetalle throws here, which makes the function return Nothing.
            lOrdenDet = pDetalle.Select(Function(A) New TRegExpOrdenDetalle With {.Articulo_Id = A.Articulo_Id,
                                            .Cantidad = Convert.ToDouble(A.Cantidad),
                                            .Precio_Unitario = A.Precio}).ToList
            ' The converted lines become the order's detail. For example, a sale line for "A100"
            ' with Cantidad 2 and Precio 1500 becomes a delivery line with 2.0 and 1500.
            pOrdenExp.DetalleOrden = lOrdenDet
            ' The location is copied field by field from the sale header. Only the zone comes from
            ' the branch parameters.
            pOrdenExp.Ubicacion = New TRegExpOrdenUbicacion
            ' The header's location id becomes the Ubicacion ID, so the delivery location refers
            ' to the same location record the sale used.
            pOrdenExp.Ubicacion.ID = pEncabezado.Ubicacion_Id
            pOrdenExp.Ubicacion.Nombre = pEncabezado.Ubicacion_Nombre
            pOrdenExp.Ubicacion.Nivel1_Id = pEncabezado.Nivel1_Id
            pOrdenExp.Ubicacion.Nivel2_Id = pEncabezado.Nivel2_Id
            pOrdenExp.Ubicacion.Nivel3_Id = pEncabezado.Nivel3_Id
            pOrdenExp.Ubicacion.Nivel4_Id = pEncabezado.Nivel4_Id
            pOrdenExp.Ubicacion.Ubicacion_Observaciones = pEncabezado.Ubicacion_Observaciones
            ' Zona_Id comes from the branch parameters loaded in Crea_Orden_Compra, not from the
            ' header.
            pOrdenExp.Ubicacion.Zona_Id = pParamSuc.Zona_Id
            pOrdenExp.Ubicacion.Ubicacion_Senas = pEncabezado.Ubicacion_Senas
            ' Referencia receives the header's Ubicacion_Barrio, so the field names differ between
            ' the two records.
            pOrdenExp.Ubicacion.Referencia = pEncabezado.Ubicacion_Barrio
            pOrdenExp.Ubicacion.Localidad = pEncabezado.Ubicacion_Localidad
            ' Localidad and NumLocalidad take the header's two locality fields as they are.
            pOrdenExp.Ubicacion.NumLocalidad = pEncabezado.Ubicacion_Num_Localidad
            pOrdenExp.Ubicacion.Lado = pEncabezado.Ubicacion_Lado
            ' Colour id and colour name are fixed at these two values for every order this method
            ' builds.
            pOrdenExp.Ubicacion.Color_Id = 1
            pOrdenExp.Ubicacion.Color_Nombre = "Blanco"
            ' The four level names are looked up by the caller and passed in, since the header
            ' holds only the level ids.
            pOrdenExp.Ubicacion.Nivel1_Nombre = pNivel1_Nombre
            pOrdenExp.Ubicacion.Nivel2_Nombre = pNivel2_Nombre
            pOrdenExp.Ubicacion.Nivel3_Nombre = pNivel3_Nombre
            pOrdenExp.Ubicacion.Nivel4_Nombre = pNivel4_Nombre
        Catch ex As Exception
            ' Any exception discards the partly built record, so the caller sees Nothing rather
            ' than a half-filled order.
            pOrdenExp = Nothing
        End Try
        Return pOrdenExp
    End Function
    ''' <summary>
    ''' Writes the sale, sends it to the delivery service and empties the cart as one unit on the
    ''' shared connection. Returns "ID:" plus the new sale number on success, or the message of the
    ''' first step that failed. A rejected key returns "Conexión Invalida".
    ''' </summary>
    Public Function Crea_Orden_Compra(ByVal pConexion As String, ByVal pEncabezado As TRegEcoVentaEncabezado, ByVal pDetalle As List(Of TRegEcoVentaDetalle), ByVal pPago As TRegEcoVentaPago, ByVal pTelefono As String, ByVal pGastoEnvio As String, ByVal pMontoEnvio As Double, ByVal pCarrito As Long, ByVal pNombreCliente As String) As String
        ' Holds the sale reply first and then, if anything fails, the exception message. It is the
        ' value returned.
        Dim msg As String = ""
        ' Stays 0 unless the sale reply carries "ID:". The number read from it is passed to
        ' CrearOrdenExpress for the Observacion text.
        Dim nuevaOrdenEc As Long = 0
        ' A blank record that CrearOrdenExpress replaces once the sale reply carries an id.
        Dim pOrdenExp As TRegExpOrden = New TRegExpOrden
        ' The four level names start empty and are filled from the Nivel lookups once the sale has
        ' been written.
        Dim sNivel1_Nombre As String = ""
        Dim sNivel2_Nombre As String = ""
        Dim sNivel3_Nombre As String = ""
        Dim sNivel4_Nombre As String = ""
        If ValidarConexion(pConexion) Then
            ' All three table objects use _Transaccion.Conexion, so their work falls inside the
            ' transaction begun below.
            Dim _EcoVenta As TEcoVenta = New TEcoVenta(_Transaccion.Conexion)
            Dim _CarritoDetalle As TEcoCarritoDetalle = New TEcoCarritoDetalle(_Transaccion.Conexion)
            Dim _EcoParametro As TEcoParametro = New TEcoParametro(_Transaccion.Conexion)
            Dim _ParamSuc As TRegEcoParametro = New TRegEcoParametro
            ' PlanLealtad is created without the connection. Each of its lookups receives
            ' pConexion instead.
            Dim PlanLealtad As TPlanLealtad = New TPlanLealtad
            ' Everything up to Commit runs inside this transaction. An exception anywhere in the
            ' Try goes to RollBack, so a failing step must throw rather than return quietly.
            _Transaccion.BeginTransaction()
            ' Every step from the parameter load to the Commit sits in this Try, so a throw at any
            ' point reaches the RollBack.
            Try
                ' The branch parameters are required because the call center, customer and zone
                ' for the delivery order come from them. A failed Load aborts the whole purchase.
                If _EcoParametro.Load(pEncabezado.Emp_id, pEncabezado.Suc_id) Then
                    ' _ParamSuc replaces the empty record created above, giving CrearOrdenExpress
                    ' the call center, customer and zone.
                    _ParamSuc = _EcoParametro.Param
                Else
                    ' A failed Load becomes an exception carrying the table's message, which rolls
                    ' back and becomes the return value.
                    Throw New Exception(_EcoParametro.MSG_Error)
                End If
                ' The call center is stamped on the header before the sale is written, so the
                ' stored sale and the delivery order carry the same value.
                pEncabezado.CallCenter = _ParamSuc.Call_Center
                ' The table writes header, detail lines and payment in one call and answers with a
                ' string rather than a Boolean. The checks below read that string.
                msg = _EcoVenta.Crea_Orden_Compra(pEncabezado, pDetalle, pPago)
                ' An empty reply skips both the id branch and the throw, and the flow continues to
                ' the cart step.
                If msg <> "" Then
                    ' A reply that contains "ID:" is the success form. Any other nonempty text is
                    ' rethrown as the error.
                    If msg.IndexOf("ID:") >= 0 Then
                        ' The prefix is stripped and the rest is converted to Long. For example,
                        ' "ID:1542" gives 1542. Text that is not a number makes the conversion
                        ' throw, and the purchase rolls back.
                        nuevaOrdenEc = msg.Replace("ID:", "")
                        ' The delivery order needs the names of the four location levels, not only
                        ' their ids. If any lookup yields no record, reading Nombre throws and the
                        ' catch rolls back.
                        sNivel1_Nombre = PlanLealtad.Nivel1_ListKey(pConexion, pEncabezado.Emp_id, pEncabezado.Nivel1_Id).Nombre
                        ' Level two is looked up with both the level one and level two ids, since
                        ' the key of each level includes the levels above it.
                        sNivel2_Nombre = PlanLealtad.Nivel2_ListKey(pConexion, pEncabezado.Emp_id, pEncabezado.Nivel1_Id, pEncabezado.Nivel2_Id).Nombre
                        ' Level three needs the three ids above it, so a wrong level one id also
                        ' makes this lookup miss.
                        sNivel3_Nombre = PlanLealtad.Nivel3_ListKey(pConexion, pEncabezado.Emp_id, pEncabezado.Nivel1_Id, pEncabezado.Nivel2_Id, pEncabezado.Nivel3_Id).Nombre
                        ' Level four is the deepest lookup and takes all four ids together with
                        ' the company.
                        sNivel4_Nombre = PlanLealtad.Nivel4_ListKey(pConexion, pEncabezado.Emp_id, pEncabezado.Nivel1_Id, pEncabezado.Nivel2_Id, pEncabezado.Nivel3_Id, pEncabezado.Nivel4_Id).Nombre
                        ' All the pieces gathered so far go to CrearOrdenExpress: header, lines,
                        ' payment, branch parameters, shipping, new sale number and the four
                        ' names.
                        pOrdenExp = CrearOrdenExpress(pEncabezado, pDetalle, pPago, pTelefono, pGastoEnvio, _ParamSuc, pMontoEnvio, nuevaOrdenEc, sNivel1_Nombre, sNivel2_Nombre, sNivel3_Nombre, sNivel4_Nombre, pNombreCliente)
                        ' CrearOrdenExpress catches its own exceptions and returns Nothing. The
                        ' failure is raised again here so that it reaches RollBack.
                        If IsNothing(pOrdenExp) Then
                            ' This fixed message is what the caller receives when the mapping
                            ' fails.
                            Throw New Exception("No se creo Detalle de Orden en Express")
                        End If
                    Else
                        ' The table's own text becomes the exception message, and so becomes what
                        ' the caller gets back after the rollback.
                        Throw New Exception(msg)
                    End If
                End If
                ' The cart lines are removed inside the same Try, before the delivery request. A
                ' later exception therefore reaches RollBack together with the sale.
                _CarritoDetalle.Col.Carrito = pCarrito
                ' The cart is cleared before the delivery request is sent, so a delivery failure
                ' undoes both the sale and the clearing.
                If Not _CarritoDetalle.Eliminar_Carrito_Detalle() Then
                    Throw New Exception("No se pudo Borrar el carrito")
                End If
                ' The delivery client is created without the connection. It receives pConexion and
                ' the built order on the call that follows.
                Dim _Express As TExpress = New TExpress
                ' A nonempty Respuesta_Mensaje is the delivery service's error. An empty one means
                ' the order was accepted.
                Dim respExp As TRegExpOrdenRespuesta = _Express.ExpOrden_Insert(pConexion, pOrdenExp)
                ' Only Respuesta_Mensaje decides success here. Orden_Id is then written onto the
                ' sale header before the commit.
                If respExp.Respuesta_Mensaje <> "" Then
                    Throw New Exception(respExp.Respuesta_Mensaje)
                End If
                ' The delivery order id is written onto the sale header just before Commit, so the
                ' two records can be matched later.
                _EcoVenta.Actualizar_Orden_Compra_Encabezado_Venta(respExp.Orden_Id)
                ' Reached only when no step threw, so the sale, the header update and the cart
                ' clearing become permanent together.
                _Transaccion.Commit()
            Catch ex As Exception
                ' The exception is logged through Save_Msg after RollBack. The caller receives
                ' only ex.Message.
                _Transaccion.RollBack()
                ' Save_Msg receives the whole exception after the rollback, while the caller only
                ' sees its Message.
                Save_Msg(ex)
                ' The caller gets the message of whichever step threw, for example "No se pudo
                ' Borrar el carrito".
                msg = ex.Message
            End Try
        Else
            msg = "Conexión Invalida"
        End If
        ' Runs after either Commit or RollBack, and also after a rejected key.
        _Transaccion.Conexion.Close()
        Return msg
    End Function
    ''' <summary>
    ''' Lines of the cart priced for the branch, in the sale detail form that Crea_Orden_Compra
    ''' takes.
    ''' </summary>
    Public Function Consultar_Articulo_Carrito_Detalle_Venta(ByVal pConexion As String, ByVal pSuc_Id As Integer, ByVal pCarrito As Integer) As List(Of TRegEcoVentaDetalle)
        Dim _datos As List(Of TRegEcoVentaDetalle) = Nothing

        If ValidarConexion(pConexion) Then
            Dim _EcoVenta As TEcoVenta = New TEcoVenta(_Transaccion.Conexion)
            ' Branch and cart go as arguments, and the lines come back in TRegEcoVentaDetalle
            ' form.
            _datos = _EcoVenta.Consultar_Articulo_Carrito_Detalle_Venta(pSuc_Id, pCarrito)

        End If
        _Transaccion.Conexion.Close()
        Return _datos

    End Function
    ''' <summary>
    ''' Payment data of one order, by company, call center and order id.
    ''' </summary>
    Public Function Venta_Datos_Pago(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Long) As TRegEcoVentaPago
        Dim _datos As TRegEcoVentaPago = Nothing

        If ValidarConexion(pConexion) Then
            Dim _EcoVenta As TEcoVenta = New TEcoVenta(_Transaccion.Conexion)
            ' Company, call center and order id go as arguments, and the payment record is
            ' returned unchecked.
            _datos = _EcoVenta.Venta_Datos_Pago(pEmp_Id, pCC_Id, pOrden_Id)

        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function
    Public Function Obtener_Venta_Datos_Pago(ByVal pConexion As String, ByVal pVenta_Id As Long) As TRegEcoVentaPago
        Dim _datos As TRegEcoVentaPago = Nothing

        If ValidarConexion(pConexion) Then
            Dim _EcoVenta As TEcoVenta = New TEcoVenta(_Transaccion.Conexion)
            ' This variant looks the payment up by sale id alone.
            _datos = _EcoVenta.Obtener_Venta_Datos_Pago(pVenta_Id)
        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function
    ''' <summary>
    ''' Status history of one sale.
    ''' </summary>
    Public Function Lista_Estado_Venta(ByVal pConexion As String, ByVal pVenta_Id As Integer) As List(Of TRegEcoVentaEstadoHistorico)
        Dim _datos As List(Of TRegEcoVentaEstadoHistorico) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoVenta As TVentaEstadoHistorico = New TVentaEstadoHistorico(_Transaccion.Conexion)
            ' pVenta_Id goes on Col.Venta of the history table, and Lista takes no arguments.
            _EcoVenta.Col.Venta = pVenta_Id
            _datos = _EcoVenta.Lista

        End If
        _Transaccion.Conexion.Close()
        Return _datos

    End Function
    ''' <summary>
    ''' Runs the same header update as the step inside Crea_Orden_Compra, on its own and with no
    ''' BeginTransaction. Returns MSG_Error on failure.
    ''' </summary>
    Public Function Actualizar_Orden_Compra_Encabezado_Venta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pVenta_Id As Integer, ByVal pOrden_Id As Integer) As String
        Dim msg As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoVenta As TEcoVenta = New TEcoVenta(_Transaccion.Conexion)
            _EcoVenta.Col.Emp_Id = pEmp_Id
            _EcoVenta.Col.Suc_Id = pSuc_Id
            _EcoVenta.Col.Venta_Id = pVenta_Id
            ' Company, branch and sale id are set on Col first, and the order id goes as the
            ' argument. Inside Crea_Orden_Compra, the same call runs on the table object that
            ' wrote the sale.
            If Not _EcoVenta.Actualizar_Orden_Compra_Encabezado_Venta(pOrden_Id) Then
                msg = _EcoVenta.MSG_Error
            End If
        Else
            msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return msg
    End Function

    Public Function EliminaVenta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pVenta_Id As Integer) As String
        Dim msg As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoVenta As TEcoVenta = New TEcoVenta(_Transaccion.Conexion)
            _EcoVenta.Col.Emp_Id = pEmp_Id
            _EcoVenta.Col.Suc_Id = pSuc_Id
            _EcoVenta.Col.Venta_Id = pVenta_Id

            ' Company, branch and sale id on Col are the only inputs. This call runs outside any
            ' transaction.
            If Not _EcoVenta.EliminaVenta() Then
                msg = _EcoVenta.MSG_Error
            End If
        Else
            msg = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return msg
    End Function
    ''' <summary>
    ''' Orders that match the company, branch, sale and member.
    ''' </summary>
    Public Function Consultar_Venta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pVenta_Id As Integer, ByVal pSocio_Id As Long) As List(Of TRegEcoOrden)
        Dim _datos As List(Of TRegEcoOrden) = Nothing
        If ValidarConexion(pConexion) Then

            Dim _EcoOrden As TEcoOrden = New TEcoOrden(_Transaccion.Conexion)
            ' All four values go to Lista as arguments, and Col is not set.
            _datos = _EcoOrden.Lista(pEmp_Id, pSuc_Id, pVenta_Id, pSocio_Id)


        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function


    ''' <summary>
    ''' All past orders of a member in one company and branch.
    ''' </summary>
    Public Function Consultar_Ordenes_Historicas_Socio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pSocio_Id As Long) As List(Of TRegEcoOrden)
        Dim _datos As List(Of TRegEcoOrden) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _EcoOrden As TEcoOrden = New TEcoOrden(_Transaccion.Conexion)
            _EcoOrden.Col.Suc_Id = pSuc_Id
            _EcoOrden.Col.Emp_Id = pEmp_Id
            _EcoOrden.Col.Socio_Id = pSocio_Id
            ' Company, branch and member travel on Col, and the table call takes no arguments.
            _datos = _EcoOrden.Consultar_Ordenes_Historicas_Socio()
        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function


    Public Function Clasificar_Articulo_Orden(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pOrden_Id As Integer, ByVal pArticulo_Id As String, ByVal pPuntuacion As Integer, ByVal pComentario As String, ByVal pEsNuevo As Boolean, ByVal pDiferenciaPuntuacuion As Integer) As String
        Dim _error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _EcoOrden As TEcoOrden = New TEcoOrden(_Transaccion.Conexion)
            _EcoOrden.Col.Emp_Id = pEmp_Id
            _EcoOrden.Col.Suc_Id = pSuc_Id
            _EcoOrden.Col.Articulo_Id = pArticulo_Id
            ' The order id travels in Col.Venta_Id, the same field the sale methods use for a
            ' sale.
            _EcoOrden.Col.Venta_Id = pOrden_Id

            ' The score, comment, new-rating flag and score difference pass straight through. This
            ' method does no arithmetic on them.
            If Not _EcoOrden.Clasificar_Articulo_Orden(pPuntuacion, pComentario, pEsNuevo, pDiferenciaPuntuacuion) Then
                _error = _EcoOrden.MSG_Error
            End If
        Else
            _error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _error
    End Function
    ''' <summary>
    ''' The rating given to one article of an order. Returns Nothing on a rejected key.
    ''' </summary>
    Public Function Consultar_Puntuacion_Articulo_Orden(ByVal pConexion As String, pOrden_Id As Integer, pArticulo_Id As String) As TRegEcoCalificacionArticuloOrden
        Dim _datos As TRegEcoCalificacionArticuloOrden = Nothing

        If ValidarConexion(pConexion) Then
            Dim _EcoOrden As TEcoOrden = New TEcoOrden(_Transaccion.Conexion)
            _EcoOrden.Col.Articulo_Id = pArticulo_Id
            ' Article and order id go on Col, with the order in Venta_Id. No company or branch is
            ' set.
            _EcoOrden.Col.Venta_Id = pOrden_Id
            _datos = _EcoOrden.Consultar_Puntuacion_Articulo_Orden()

        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function


#End Region


#Region "ECO_ATRIBUTO"
#Region "INSERT_ECO_ATRIBUTO"
    Public Function Atributo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoAtributo) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Atributo As TEcoAtributo
            _Atributo = New TEcoAtributo(_Transaccion.Conexion)
            _Atributo.Col = pDatos
            If Not _Atributo.Insert Then
                _Error = _Atributo.MSG_Error
            Else
                ' The attribute's Id after Insert follows "ID:", for example "ID:6".
                _Error = "ID:" & _Atributo.Col.Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_ATRIBUTO"
    Public Function Atributo_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoAtributo) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Atributo As TEcoAtributo
            _Atributo = New TEcoAtributo(_Transaccion.Conexion)
            _Atributo.Col = pDatos
            ' The caller's attribute record is what Modify sees.
            If Not _Atributo.Modify() Then
                _Error = _Atributo.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_ATRIBUTO"
    ''' <summary>
    ''' The attribute is deleted only when no article uses it. Otherwise the fixed message is
    ''' returned and nothing is removed.
    ''' </summary>
    Public Function Atributo_Delete(ByVal pConexion As String, ByVal pAtributo_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _Atributo As TEcoAtributo
            _Atributo = New TEcoAtributo(_Transaccion.Conexion)
            _Atributo.Col.Id = pAtributo_Id
            ' The usage check runs before Remove. When it reports a link, Remove is never called.
            If Not _Atributo.ExisteAtributoAsociadoArticulo Then
                If Not _Atributo.Remove Then
                    _Error = _Atributo.MSG_Error
                End If
            Else
                ' This fixed message replaces MSG_Error when the attribute is still in use.
                _Error = "El atributo no puede ser eliminado debido a que está relacionado o cuenta con transacciones enlazadas."
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_ATRIBUTO"
#Region "OBTENER_UN_ECO_ATRIBUTO"
    Public Function Atributo_ListKey(ByVal pConexion As String, ByVal pAtributo_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoAtributo
        Dim R_TRAtributo As WELVAVEX.AccesoTablas.TRegEcoAtributo = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Atributo As TEcoAtributo
            _Atributo = New TEcoAtributo(_Transaccion.Conexion)
            _Atributo.Col.Id = pAtributo_Id
            ' The attribute is keyed by Id alone, with no company.
            If _Atributo.ListKey Then
                R_TRAtributo = _Atributo.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRAtributo
    End Function
#End Region


#Region "OBTENER_LISTA_PAGINADA"
    ''' <summary>
    ''' Results and errors both come back as a DataSet; an error becomes the DataSet built by
    ''' GenereDSError.
    ''' </summary>
    Public Function Atributo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Data As DataSet = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Atributo As TEcoAtributo
            _Atributo = New TEcoAtributo(_Transaccion.Conexion)
            ' On success the table's Data is returned. On failure GenereDSError wraps the message,
            ' so the return is always a DataSet.
            If _Atributo.List(pParam) Then
                _Data = _Atributo.Data
            Else
                _Data = GenereDSError(_Atributo.MSG_Error)
            End If
        Else
            _Data = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return _Data
    End Function
#End Region


#End Region
#End Region

#Region "ECO_ATRIBUTO_DETALLE"
#Region "INSERT_ECO_ATRIBUTO_DETALLE"
    Public Function AtributoDetalle_Insert(ByVal pConexion As String, ByVal pDatos As TRegEcoAtributoDetalle) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _AtributoDetalle As TEcoAtributoDetalle
            _AtributoDetalle = New TEcoAtributoDetalle(_Transaccion.Conexion)
            _AtributoDetalle.Col = pDatos
            If Not _AtributoDetalle.Insert Then
                _Error = _AtributoDetalle.MSG_Error
            Else
                ' The detail's Id after Insert follows "ID:", for example "ID:40".
                _Error = "ID:" & _AtributoDetalle.Col.Id
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "UPDATE_ECO_ATRIBUTO_DETALLE"
    Public Function AtributoDetalle_Update(ByVal pConexion As String, ByVal pDatos As TRegEcoAtributoDetalle) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _AtributoDetalle As TEcoAtributoDetalle
            _AtributoDetalle = New TEcoAtributoDetalle(_Transaccion.Conexion)
            _AtributoDetalle.Col = pDatos
            ' The caller's record is what Modify sees.
            If Not _AtributoDetalle.Modify() Then
                _Error = _AtributoDetalle.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "DELETE_ECO_ATRIBUTO_DETALLE"
    Public Function AtributoDetalle_Delete(ByVal pConexion As String, ByVal pAtributoDetalle_Id As Integer) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then
            Dim _AtributoDetalle As TEcoAtributoDetalle
            _AtributoDetalle = New TEcoAtributoDetalle(_Transaccion.Conexion)
            ' The detail is deleted by its own Id alone.
            _AtributoDetalle.Col.Id = pAtributoDetalle_Id
            If Not _AtributoDetalle.Remove Then
                _Error = _AtributoDetalle.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function
#End Region
#Region "SELECT_ECO_ATRIBUTO"
#Region "OBTENER_UN_ECO_ATRIBUTO"
    Public Function AtributoDetalle_ListKey(ByVal pConexion As String, ByVal pAtributo_Id As Integer) As WELVAVEX.AccesoTablas.TRegEcoAtributoDetalle
        Dim R_TRAtrDet As WELVAVEX.AccesoTablas.TRegEcoAtributoDetalle = Nothing
        If ValidarConexion(pConexion) Then
            Dim _AtributoDetalle As TEcoAtributoDetalle
            _AtributoDetalle = New TEcoAtributoDetalle(_Transaccion.Conexion)
            ' pAtributo_Id is stored in Col.Id of the detail table, the same field
            ' AtributoDetalle_Insert reports after "ID:".
            _AtributoDetalle.Col.Id = pAtributo_Id
            If _AtributoDetalle.ListKey Then
                R_TRAtrDet = _AtributoDetalle.Col
            End If
        End If
        _Transaccion.Conexion.Close()
        Return R_TRAtrDet
    End Function
#End Region
#Region "OBTENER_LISTA_PAGINADA"
    Public Function AtributoDetalle_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Data As DataSet = Nothing
        If ValidarConexion(pConexion) Then
            Dim _AtributoDetalle As TEcoAtributoDetalle
            _AtributoDetalle = New TEcoAtributoDetalle(_Transaccion.Conexion)
            ' Errors and results both come back as a DataSet, the same way as Atributo_List.
            If _AtributoDetalle.List(pParam) Then
                _Data = _AtributoDetalle.Data
            Else
                _Data = GenereDSError(_AtributoDetalle.MSG_Error)
            End If
        Else
            _Data = GenereDSError("Conexion invalid!")
        End If
        _Transaccion.Conexion.Close()
        Return _Data
    End Function
#End Region
    ''' <summary>
    ''' Starts as an empty list, but a rejected key replaces it with Nothing.
    ''' </summary>
    Public Function AtributoDetalle_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoAtributoDetalle)
        Dim _datos As List(Of TRegEcoAtributoDetalle) = New List(Of TRegEcoAtributoDetalle)
        If ValidarConexion(pConexion) Then
            Dim _AtrDet As TEcoAtributoDetalle
            _AtrDet = New TEcoAtributoDetalle(_Transaccion.Conexion)
            ' The filter goes to Lista, and its list replaces the empty one set above.
            _datos = _AtrDet.Lista(pParam)
        Else
            _datos = Nothing
        End If
        _Transaccion.Conexion.Close()
        Return _datos
    End Function

#End Region
#End Region

#Region "ECO_ARTICULO_ATRIBUTO"
    ''' <summary>
    ''' Attributes assigned to articles, selected by the filter. Returns Nothing on a rejected key.
    ''' </summary>
    Public Function ArticuloAtributo_Lista_Articulo(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEcoArticuloAtributo)
        Dim _listaAtributos As List(Of TRegEcoArticuloAtributo) = New List(Of TRegEcoArticuloAtributo)
        If ValidarConexion(pConexion) Then
            Dim _ArtAtributo As TEcoArticuloAtributo
            _ArtAtributo = New TEcoArticuloAtributo(_Transaccion.Conexion)
            ' Lista_Articulo receives only the filter. Its list replaces the empty default.
            _listaAtributos = _ArtAtributo.Lista_Articulo(pParam)
        Else
            _listaAtributos = Nothing
        End If
        _Transaccion.Conexion.Close()
        Return _listaAtributos
    End Function
#End Region

#Region "ECO_ARTICULO_ATRIBUTO_DETALLE"
    ''' <summary>
    ''' The whole list is written in one call to Inserta_Descripcion. On failure its MSG_Error is
    ''' returned.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_InsertaDescripcion(ByVal pConexion As String, ByVal pDatos As List(Of TRegEcoArticuloAtributoDetalle)) As String
        Dim _Error As String = ""
        If ValidarConexion(pConexion) Then

            Dim _AtributoDetalle As New TEcoArticuloAtributoDetalle(_Transaccion.Conexion)
            ' The caller's list goes to Inserta_Descripcion unchanged, and the list is not checked
            ' here.
            If Not _AtributoDetalle.Inserta_Descripcion(pDatos) Then
                _Error = _AtributoDetalle.MSG_Error
            End If
        Else
            _Error = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return _Error
    End Function

    ''' <summary>
    ''' Lists the details of one article attribute, whose id is passed as pAtributo_Id.
    ''' </summary>
    Public Function ArticuloAtributoDetalle_ListaxArticuloAtributo(ByVal pConexion As String, ByVal pAtributo_Id As Integer) As List(Of TRegEcoArticuloAtributoDetalle)
        Dim _listaAtributos As List(Of TRegEcoArticuloAtributoDetalle) = New List(Of TRegEcoArticuloAtributoDetalle)
        If ValidarConexion(pConexion) Then
            Dim _ArtAtributoDetalle As TEcoArticuloAtributoDetalle
            _ArtAtributoDetalle = New TEcoArticuloAtributoDetalle(_Transaccion.Conexion)
            ' pAtributo_Id is stored in Col.Articulo_Atributo_Id, so the value expected is an
            ' article-attribute id.
            _ArtAtributoDetalle.Col.Articulo_Atributo_Id = pAtributo_Id
            _listaAtributos = _ArtAtributoDetalle.ListaxArticuloAtributo()
        Else
            _listaAtributos = Nothing
        End If
        _Transaccion.Conexion.Close()
        Return _listaAtributos
    End Function
#End Region

#Region "MIGRACION_LDCOM"

    ''' <summary>
    ''' The import methods from the main system take no connection key and never call
    ''' ValidarConexion. They work on _Transaccion.Conexion as it stands and close it when done.
    ''' Each returns an empty string or MSG_Error.
    ''' </summary>
    Public Function Articulo_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaArticulo As List(Of TRegArticulo)) As String
        Dim [Error] As String = ""
        ' The table object is created on the connection as it stands, because no key is checked in
        ' this method.
        Dim _EcoArt As New TEcoArticulo(_Transaccion.Conexion)
        ' Company and the whole list go to the table in one call. The list is not checked or split
        ' here.
        If Not _EcoArt.Articulo_InsertaLDCOM(pEmp_Id, pListaArticulo) Then
            [Error] = _EcoArt.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Empresa_InsertaLDCOM(ByVal pListaEmpresa As List(Of TRegEmpresa)) As String
        Dim [Error] As String = ""
        Dim _EcoEmp As New TEcoEmpresa(_Transaccion.Conexion)
        ' This import takes only the list, with no company id argument.
        If Not _EcoEmp.Empresa_InsertaLDCOM(pListaEmpresa) Then
            [Error] = _EcoEmp.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Nivel1_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel1 As List(Of TRegNivel1)) As String
        Dim [Error] As String = ""
        Dim _EcoNiv1 As New TEcoNivel1(_Transaccion.Conexion)
        ' Same pattern as Articulo_InsertaLDCOM: company and list in one call, then failure text
        ' or an empty string.
        If Not _EcoNiv1.Nivel1_InsertaLDCOM(pEmp_Id, pListaNivel1) Then
            [Error] = _EcoNiv1.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Nivel2_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel2 As List(Of TRegNivel2)) As String
        Dim [Error] As String = ""
        Dim _EcoNiv2 As New TEcoNivel2(_Transaccion.Conexion)
        ' Level two rows are imported with the company and the list passed as they are.
        If Not _EcoNiv2.Nivel2_InsertaLDCOM(pEmp_Id, pListaNivel2) Then
            [Error] = _EcoNiv2.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Nivel3_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaNivel3 As List(Of TRegNivel3)) As String
        Dim [Error] As String = ""
        Dim _EcoNiv3 As New TEcoNivel3(_Transaccion.Conexion)
        ' Level three rows go through the same one-call pattern on TEcoNivel3.
        If Not _EcoNiv3.Nivel3_InsertaLDCOM(pEmp_Id, pListaNivel3) Then
            [Error] = _EcoNiv3.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function SubCategoriaArticulo_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSubCategoriaArt As List(Of TRegSubCategoriaArt)) As String
        Dim [Error] As String = ""
        Dim _EcoSubCat As New TEcoSubCategoriaArticulo(_Transaccion.Conexion)
        ' Subcategories go to SubCategoria_InsertaLDCOM on their own table object.
        If Not _EcoSubCat.SubCategoria_InsertaLDCOM(pEmp_Id, pListaSubCategoriaArt) Then
            [Error] = _EcoSubCat.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Sucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSucursal As List(Of TRegSucursal)) As String
        Dim [Error] As String = ""
        Dim _EcoSuc As New TEcoSucursal(_Transaccion.Conexion)
        ' Branches are imported with the company and the list in one call.
        If Not _EcoSuc.Sucursal_InsertaLDCOM(pEmp_Id, pListaSucursal) Then
            [Error] = _EcoSuc.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Depto_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaDepto As List(Of TRegDepartamento)) As String
        Dim [Error] As String = ""
        Dim _EcoDep As New TEcoDepartamento(_Transaccion.Conexion)
        ' Departments are imported through TEcoDepartamento, the same table that
        ' Departamento_Insert uses.
        If Not _EcoDep.Depto_InsertaLDCOM(pEmp_Id, pListaDepto) Then
            [Error] = _EcoDep.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Marca_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaMarca As List(Of TRegMarca)) As String
        Dim [Error] As String = ""
        Dim _EcoMar As New TEcoMarca(_Transaccion.Conexion)
        ' Brands are imported with the company and the list passed unchanged.
        If Not _EcoMar.Marca_InsertaLDCOM(pEmp_Id, pListaMarca) Then
            [Error] = _EcoMar.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function Casa_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCasa As List(Of TRegCasa)) As String
        Dim [Error] As String = ""
        Dim _EcoMar As New TEcoCasa(_Transaccion.Conexion)
        ' Casa rows go to Casa_InsertaLDCOM with the company.
        If Not _EcoMar.Casa_InsertaLDCOM(pEmp_Id, pListaCasa) Then
            [Error] = _EcoMar.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function CategoriaArticulo_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCategoriaArticulo As List(Of TRegCategoriaArticulo)) As String
        Dim [Error] As String = ""
        Dim _EcoMar As New TEcoCategoriaArticulo(_Transaccion.Conexion)
        ' Categories go through Categoria_InsertaLDCOM on TEcoCategoriaArticulo.
        If Not _EcoMar.Categoria_InsertaLDCOM(pEmp_Id, pListaCategoriaArticulo) Then
            [Error] = _EcoMar.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function ArticuloCaracteristicas_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaCaracteristicasArticulo As List(Of TRegArticuloCaracteristicas)) As String
        Dim [Error] As String = ""
        Dim _EcoMar As New TEcoCaracteristicas(_Transaccion.Conexion)
        ' Characteristics are imported through TEcoCaracteristicas, the table the
        ' ArticuloCaracteristicas methods use.
        If Not _EcoMar.Caracteristicas_InsertaLDCOM(pEmp_Id, pListaCaracteristicasArticulo) Then
            [Error] = _EcoMar.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    Public Function ArticuloPregFrecuentes_InsertaLDCOM(ByVal pEmp_Id As Integer, pListaPregFrecuentes As List(Of TRegArticuloPregFrecuentes)) As String
        Dim [Error] As String = ""
        Dim _EcoPregFrec As New TEcoPregFrecuentes(_Transaccion.Conexion)
        ' Frequent questions are imported with the company and the list in one call.
        If Not _EcoPregFrec.PregFrecuentes_InsertaLDCOM(pEmp_Id, pListaPregFrecuentes) Then
            [Error] = _EcoPregFrec.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function

    Public Function ArticuloImagenes_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaImagenes As List(Of TRegArticuloImagen)) As String
        Dim [Error] As String = ""
        Dim _EcoImagenes As New TEcoArticuloImagenes(_Transaccion.Conexion)
        ' Images go to Imagenes_InsertaLDCOM on TEcoArticuloImagenes.
        If Not _EcoImagenes.Imagenes_InsertaLDCOM(pEmp_Id, pListaImagenes) Then
            [Error] = _EcoImagenes.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function

    Public Function ArticuloSugerido_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSugerido As List(Of TRegArticuloSugerido)) As String
        Dim [Error] As String = ""
        Dim _EcoSugerido As New TEcoArticuloSugerido(_Transaccion.Conexion)
        ' Suggestions are imported with the company and the list passed unchanged.
        If Not _EcoSugerido.Sugerido_InsertaLDCOM(pEmp_Id, pListaSugerido) Then
            [Error] = _EcoSugerido.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function
    ''' <summary>
    ''' Any exception returns Nothing instead of a list.
    ''' </summary>
    Public Function ArticuloSugerido_ListAll(ByVal pEmp_Id As Integer) As List(Of TRegEcoArticuloSugerido)
        Dim _lista As List(Of TRegEcoArticuloSugerido) = New List(Of TRegEcoArticuloSugerido)
        Try
            Dim _EcoSugerido As New TEcoArticuloSugerido(_Transaccion.Conexion)
            ' The company goes as an argument to ListaAll, and no key is checked before this call.
            _lista = _EcoSugerido.ListaAll(pEmp_Id)
            _Transaccion.Conexion.Close()
        Catch ex As Exception
            _lista = Nothing
        End Try
        Return _lista
    End Function
    Public Function ArticuloXSucursal_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaAXS As List(Of TRegArticuloXSucursal)) As String
        Dim [Error] As String = ""
        Dim _EcoAxS As New TEcoArticuloXSucursal(_Transaccion.Conexion)
        ' Article-by-branch rows go to ArticuloXSucursal_InsertaLDCOM with the company.
        If Not _EcoAxS.ArticuloXSucursal_InsertaLDCOM(pEmp_Id, pListaAXS) Then
            [Error] = _EcoAxS.MSG_Error
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function

#End Region

#Region "ECO_ESQUEMA_SECCION"
    ''' <summary>
    ''' Page sections for one company and branch.
    ''' </summary>
    Public Function EsquemaSeccion_Lista(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegEcoEsquemaSeccion)
        Dim _Lista As List(Of TRegEcoEsquemaSeccion) = Nothing
        If ValidarConexion(pConexion) Then
            Dim _Esquema As TEcoEsquemaSeccion = New TEcoEsquemaSeccion(_Transaccion.Conexion)
            _Esquema.Col.Emp_Id = pEmp_Id
            _Esquema.Col.Suc_Id = pSuc_Id

            ' Company and branch travel on Col, and Lista takes no arguments.
            _Lista = _Esquema.Lista
        End If
        _Transaccion.Conexion.Close()
        Return _Lista
    End Function
    ''' <summary>
    ''' The whole list is saved in one ModifyEsquema call. Returns MSG_Error on failure.
    ''' </summary>
    Public Function EsquemaSeccion_Update(ByVal pConexion As String, ByVal pLista As List(Of TRegEcoEsquemaSeccion)) As String
        Dim [Error] As String = ""
        If ValidarConexion(pConexion) Then

            Dim _EcoSec As New TEcoEsquemaSeccion(_Transaccion.Conexion)
            ' ModifyEsquema receives the caller's list unchanged. Its failure text becomes the
            ' result.
            If Not _EcoSec.ModifyEsquema(pLista) Then
                [Error] = _EcoSec.MSG_Error
            End If
        Else
            [Error] = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()

        Return [Error]
    End Function


#End Region

End Class
