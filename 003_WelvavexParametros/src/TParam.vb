' Two classes store settings as name/value rows and map them onto a record object, exposed through
' Param. TParametrosKiosco keys its rows in Parametro_Kiosco by kiosk id, and TParametrosTaller
' keys its rows in Taller_Parametros by company and workshop id. Load reads the rows joined to
' their parent tables and routes each Parametro_Nombre to one record field. Save runs in one
' transaction: it deletes every row for the key, then inserts one row per field. Failures return
' False and leave the text in MSG_Error, also passed to Save_Msg, and the name constants must stay
' identical between Save and Load.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TParametrosKiosco
    Private _Transaccion As TTransaction
    ''' <summary>
    ''' The record that Load fills and Save writes; Param replaces it as a whole, so a caller can
    ''' build one and call Save without loading first.
    ''' </summary>
    Private _Param As WELVAVEX.AccesoTablas.TRegParamKiosco
    Private _MsgError As String
    Private _Cols As WELVAVEX.AccesoTablas.TRegParamKiosco

    ''' <summary>
    ''' pt_Kiosco_Id is a column name in both Kiosco and Parametro_Kiosco; the remaining constants
    ''' are stored as Parametro_Nombre values, so renaming one makes existing rows stop matching in
    ''' Load until they are saved again.
    ''' </summary>
    Const pt_Kiosco_Id As String = "Kiosco_Id"
    Const pt_BackgroundColor As String = "BackgroundColor"
    Const pt_CurrentPageIndicatorTintColor As String = "CurrentPageIndicatorTintColor"
    Const pt_LabelTextColor As String = "LabelTextColor"
    Const pt_Moneda_Simbolo As String = "Moneda_Simbolo"
    Const pt_PrimaryColor As String = "PrimaryColor"
    Const pt_ProductContentLabelColor As String = "ProductContentLabelColor"
    Const pt_ProductNavBarActiveLabelColor As String = "ProductNavBarActiveLabelColor"
    Const pt_ProductNavBarLabelColor As String = "ProductNavBarLabelColor"
    Const pt_SecundaryColor As String = "SecundaryColor"
    Const pt_Url_Imagenes As String = "Url_Imagenes"
    Const pt_Time_ImageCarrousel As String = "Time_ImageCarrousel"
    Const pt_Time_PriceDetail As String = "Time_PriceDetail"

#Region "Metodos de acceso"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        ' The transaction wraps the given connection and supplies it to every query, delete and
        ' insert, so Save's statements share one transaction.
        _Transaccion = New TTransaction(pConexion)
        ' Starts with an empty record so Param is never Nothing before Load or a Param assignment.
        _Param = New WELVAVEX.AccesoTablas.TRegParamKiosco

    End Sub
    Public Property Param As WELVAVEX.AccesoTablas.TRegParamKiosco
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegParamKiosco)
            _Param = value

        End Set
        Get
            Return _Param
        End Get
    End Property

    ''' <summary>
    ''' Holds the text of the last failure and is never cleared on success, so it is meaningful only
    ''' right after Load or Save returned False.
    ''' </summary>
    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property
    ''' <summary>
    ''' Joins Kiosco with Parametro_Kiosco on Kiosco_Id and filters by pKiosco_id, so no rows come
    ''' back when the kiosk row is missing. That case still returns True, and the DataTable overload
    ''' then blanks the fields.
    ''' </summary>
    Public Function Load(ByVal pKiosco_id As Integer) As Boolean
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)
            mQry.Selected(New TField("P", pt_Kiosco_Id))
            mQry.Selected(New TField("P", "Parametro_Nombre"))
            mQry.Selected(New TField("P", "Parametro_Valor"))
            mQry.From(New TFrom("Kiosco", "K", True))
            mQry.From(New TFrom("Parametro_Kiosco", "P", True))
            mQry.Where(New TField("P", pt_Kiosco_Id), OperadoresFiltros.Igual, New TField("K", pt_Kiosco_Id))
            mQry.Where(New TField("K", pt_Kiosco_Id), OperadoresFiltros.Igual, New TValue(pKiosco_id))
            If mQry.Open = False Then
                Save_Msg(Me, mQry.MSG_Error, "Load")
                _MsgError = mQry.MSG_Error
                Return False
            Else
                ' Resolves to the private DataTable overload, which copies the rows into _Param.
                Load(mQry.Data)
                Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Replaces all stored parameters of _Param.Kiosco_Id with the current field values: one
    ''' delete, then twelve inserts. Either all of them persist or the rollback discards them.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim mIns As New TInsert(_Transaccion.Conexion)
            Dim mDel As New TDelete(_Transaccion.Conexion)
            mDel.Table = "Parametro_Kiosco"
            ' Removes every row of the kiosk, including names with no matching constant, so after
            ' a save exactly the twelve named rows remain.
            mDel.Where(New TField(pt_Kiosco_Id), OperadoresFiltros.Igual, New TValue(_Param.Kiosco_Id))
            If mDel.Execute = False Then
                ' Throwing instead of returning sends control to the Catch, which rolls back the
                ' transaction.
                Throw New Exception(mDel.MSG_Error)
            End If

            Save(mIns, pt_BackgroundColor, _Param.BackgroundColor)
            Save(mIns, pt_CurrentPageIndicatorTintColor, _Param.CurrentPageIndicatorTintColor)
            Save(mIns, pt_LabelTextColor, _Param.LabelTextColor)
            Save(mIns, pt_Moneda_Simbolo, _Param.Moneda_Simbolo)
            Save(mIns, pt_PrimaryColor, _Param.PrimaryColor)
            Save(mIns, pt_ProductContentLabelColor, _Param.ProductContentLabelColor)
            Save(mIns, pt_ProductNavBarActiveLabelColor, _Param.ProductNavBarActiveLabelColor)
            Save(mIns, pt_ProductNavBarLabelColor, _Param.ProductNavBarLabelColor)
            Save(mIns, pt_SecundaryColor, _Param.SecundaryColor)
            Save(mIns, pt_Url_Imagenes, _Param.Url_Imagenes)
            Save(mIns, pt_Time_ImageCarrousel, _Param.Time_ImageCarrousel)
            Save(mIns, pt_Time_PriceDetail, _Param.Time_PriceDetail)
            ' Reached only after every insert succeeded, because the helper throws on the first
            ' failed insert.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try


    End Function

#End Region
#Region "Otras funciones"
    ''' <summary>
    ''' Reuses one TInsert by clearing it for each row. The key comes from _Param, and each row gets
    ''' its own Now timestamp.
    ''' </summary>
    Private Sub Save(ByVal pInsert As TInsert, ByVal pCampo As String, ByVal pValor As String)
        pInsert.Clear()
        pInsert.Table = "Parametro_Kiosco"
        pInsert.Into(pt_Kiosco_Id, New TValue(_Param.Kiosco_Id))
        pInsert.Into("Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Parametro_Valor", New TValue(pValor))
        pInsert.Into("Parametro_Fec_Actualizacion", New TValue(Now))
        If pInsert.Execute = False Then
            ' Prefixes the parameter name so the error names the failing row, for example
            ' "PrimaryColor " followed by the insert's message.
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' Takes Kiosco_Id from the first row, then assigns each row's value by its name. Unknown names
    ''' are ignored, and fields without a row keep whatever _Param held before, because the record
    ''' is not reset first.
    ''' </summary>
    Private Sub Load(ByVal pData As DataTable)
        If pData.Rows.Count > 0 Then
            _Param.Kiosco_Id = pData.Rows(0)(pt_Kiosco_Id)
            For Each mRow As DataRow In pData.Rows
                Select Case mRow("Parametro_Nombre")
                    Case pt_BackgroundColor
                        _Param.BackgroundColor = mRow("Parametro_Valor")
                    Case pt_CurrentPageIndicatorTintColor
                        _Param.CurrentPageIndicatorTintColor = mRow("Parametro_Valor")
                    Case pt_LabelTextColor
                        _Param.LabelTextColor = mRow("Parametro_Valor")
                    Case pt_Moneda_Simbolo
                        _Param.Moneda_Simbolo = mRow("Parametro_Valor")
                    Case pt_PrimaryColor
                        _Param.PrimaryColor = mRow("Parametro_Valor")
                    Case pt_ProductContentLabelColor
                        _Param.ProductContentLabelColor = mRow("Parametro_Valor")
                    Case pt_ProductNavBarActiveLabelColor
                        _Param.ProductNavBarActiveLabelColor = mRow("Parametro_Valor")
                    Case pt_ProductNavBarLabelColor
                        _Param.ProductNavBarLabelColor = mRow("Parametro_Valor")
                    Case pt_SecundaryColor
                        _Param.SecundaryColor = mRow("Parametro_Valor")
                    Case pt_Url_Imagenes
                        _Param.Url_Imagenes = mRow("Parametro_Valor")
                    Case pt_Time_ImageCarrousel
                        _Param.Time_ImageCarrousel = mRow("Parametro_Valor")
                    Case pt_Time_PriceDetail
                        _Param.Time_PriceDetail = mRow("Parametro_Valor")
                End Select
            Next
        Else
            ' With no rows, every text field is emptied, but Kiosco_Id keeps its previous value.
            _Param.BackgroundColor = ""
            _Param.CurrentPageIndicatorTintColor = ""
            _Param.LabelTextColor = ""
            _Param.Moneda_Simbolo = ""
            _Param.PrimaryColor = ""
            _Param.ProductContentLabelColor = ""
            _Param.ProductNavBarActiveLabelColor = ""
            _Param.ProductNavBarLabelColor = ""
            _Param.SecundaryColor = ""
            _Param.Url_Imagenes = ""
            _Param.Time_ImageCarrousel = ""
            _Param.Time_PriceDetail = ""
        End If

    End Sub
#End Region

End Class
''' <summary>
''' Same load and replace pattern as TParametrosKiosco, keyed by company and workshop, with no
''' separate key column in the record beyond Empresa and Taller.
''' </summary>
Public Class TParametrosTaller
    Private _Transaccion As TTransaction
    Private _Param As WELVAVEX.AccesoTablas.TRegParamTaller
    Private _MsgError As String

    ''' <summary>
    ''' These strings are the Parametro_Nombre values written by Save and matched by Load; changing
    ''' one orphans existing rows.
    ''' </summary>
    Const pt_Suc_Base As String = "Sucursal_Base"
    Const pt_Bodega_Repuestos As String = "Bodega_Repuestos"
    Const pt_Bodega_Reparados As String = "Bodega_Reparados"
    Const pt_Movimiento_Garantia As String = "Movimiento_Garantia"
    Const pt_Categoria_Default As String = "Categoria_Default"
    Const pt_Subcategoria_Default As String = "Subcategoria_Default"
    Const pt_Marca_Default As String = "Marca_Default"


#Region "Access Metods"
    Public Sub New(ByVal pConexion As Acceso_Generico)
        _Transaccion = New TTransaction(pConexion)
        _Param = New WELVAVEX.AccesoTablas.TRegParamTaller
    End Sub
    Public Property Param As WELVAVEX.AccesoTablas.TRegParamTaller
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegParamTaller)
            _Param = value

        End Set
        Get
            Return _Param
        End Get
    End Property

    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property
    ''' <summary>
    ''' Three-way join, company to workshop to parameter rows, restricted to pEmp_id and pTaller_id.
    ''' It yields rows only if the workshop belongs to that company. An empty result still returns
    ''' True.
    ''' </summary>
    Public Function Load(ByVal pEmp_id As Integer, ByVal pTaller_id As Integer) As Boolean
        Try
            Dim mQry As New TQuery(_Transaccion.Conexion)
            mQry.Selected(New TField("A", "Parametro_Nombre"))
            mQry.Selected(New TField("A", "Parametro_Valor"))
            mQry.Selected(New TField("E", "Emp_Nombre"))
            mQry.Selected(New TField("T", "Taller_Nombre"))
            mQry.From(New TFrom("Empresa", "E", True))
            mQry.From(New TFrom("Taller", "T", True))
            mQry.From(New TFrom("Taller_Parametros", "A", True))
            mQry.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            mQry.Where(New TField("T", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            mQry.Where(New TField("T", "Taller_Id"), OperadoresFiltros.Igual, New TValue(pTaller_id))
            ' Ties parameter rows to the workshop through both key columns, so parameters of a
            ' same-numbered workshop under another company are excluded.
            mQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            mQry.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TField("T", "Taller_Id"))
            If mQry.Open = False Then
                Save_Msg(Me, mQry.MSG_Error, "Load")
                _MsgError = mQry.MSG_Error
                Return False
            Else
                Load(mQry.Data)
                Return True
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes this workshop's rows by company and workshop id, then inserts seven rows in one
    ''' transaction. _Param.Empresa and _Param.Taller must be set, because they drive both the
    ''' delete and every insert.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim mIns As New TInsert(_Transaccion.Conexion)
            Dim mDel As New TDelete(_Transaccion.Conexion)
            mDel.Table = "Taller_Parametros"
            mDel.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Both conditions restrict the delete, so only this company's workshop loses its rows.
            mDel.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Param.Taller))
            If mDel.Execute = False Then
                Throw New Exception(mDel.MSG_Error)
            End If
            ' The record fields are passed to the helper's String parameter, so each value is
            ' stored in Parametro_Valor as text.
            Save(mIns, pt_Suc_Base, _Param.Sucursal_Base)
            Save(mIns, pt_Bodega_Repuestos, _Param.Bodega_Repuestos)
            Save(mIns, pt_Bodega_Reparados, _Param.Bodega_Reparados)
            Save(mIns, pt_Movimiento_Garantia, _Param.Movimiento_Garantia)
            Save(mIns, pt_Categoria_Default, _Param.Categoria_Default)
            Save(mIns, pt_Subcategoria_Default, _Param.Subcategoria_Default)
            Save(mIns, pt_Marca_Default, _Param.Marca_Default)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Writes one name/value row under the record's Empresa and Taller, reusing the cleared
    ''' TInsert. It throws with the parameter name prefixed so Save can roll back.
    ''' </summary>
    Private Sub Save(ByVal pInsert As TInsert, ByVal pCampo As String, ByVal pValor As String)
        pInsert.Clear()
        pInsert.Table = "Taller_Parametros"
        pInsert.Into("Emp_Id", New TValue(_Param.Empresa))
        pInsert.Into("Taller_Id", New TValue(_Param.Taller))
        pInsert.Into("Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Parametro_Valor", New TValue(pValor))
        pInsert.Into("Parametro_Fec_Actualizacion", New TValue(Now))
        If pInsert.Execute = False Then
            Throw New Exception(pCampo & " " & pInsert.MSG_Error)
        End If
    End Sub

    ''' <summary>
    ''' The company and workshop names come from the join and repeat on every row, so the first row
    ''' is enough. Each row then fills the field matching its Parametro_Nombre.
    ''' </summary>
    Private Sub Load(ByVal pData As DataTable)
        If pData.Rows.Count > 0 Then
            _Param.Empresa_Nombre = pData.Rows(0)("Emp_Nombre")
            _Param.Taller_Nombre = pData.Rows(0)("Taller_Nombre")

            For Each mRow As DataRow In pData.Rows
                Select Case mRow("Parametro_Nombre")
                    Case pt_Suc_Base
                        _Param.Sucursal_Base = mRow("Parametro_Valor")
                    Case pt_Bodega_Repuestos
                        _Param.Bodega_Repuestos = mRow("Parametro_Valor")
                    Case pt_Bodega_Reparados
                        _Param.Bodega_Reparados = mRow("Parametro_Valor")
                    Case pt_Movimiento_Garantia
                        _Param.Movimiento_Garantia = mRow("Parametro_Valor")
                    Case pt_Categoria_Default
                        _Param.Categoria_Default = mRow("Parametro_Valor")
                    Case pt_Subcategoria_Default
                        _Param.Subcategoria_Default = mRow("Parametro_Valor")
                    Case pt_Marca_Default
                        _Param.Marca_Default = mRow("Parametro_Valor")
                End Select
            Next
        Else
            ' With no rows, the seven numeric settings fall back to 0. Empresa_Nombre and
            ' Taller_Nombre keep their previous values.
            _Param.Sucursal_Base = 0
            _Param.Bodega_Repuestos = 0
            _Param.Bodega_Reparados = 0
            _Param.Movimiento_Garantia = 0
            _Param.Categoria_Default = 0
            _Param.Subcategoria_Default = 0
            _Param.Marca_Default = 0
        End If

    End Sub
#End Region

End Class
