' Reads and writes rows of the Eco_Articulo_Imagenes table, which link picture paths to an article
' within a company. The class keeps one current record in _Cols, exposed through Col. Insert,
' Modify, Remove and ListKey take their key values from that record, so Col must be filled before
' they are called. ListKey puts the matching row into the inherited _Data, and Record_Load copies
' that row back into _Cols. Failures are reported by returning False or Nothing after logging with
' Save_Msg and setting _MsgError, rather than by letting exceptions escape.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoArticuloImagenes
    Inherits TManagerTable
    '
    Private _Cols As New TRegEcoArticuloImagenes
    '
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    '
    Public Property Col As TRegEcoArticuloImagenes
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoArticuloImagenes)
            _Cols = value
        End Set
    End Property
    '
    Public Overrides Function Insert() As Boolean
        Try
            ' The new id is the company's highest Imagen_Id plus one, so Emp_Id must be set first;
            ' with a current maximum of 7 the row gets 8, and any value already in Imagen_Id is
            ' overwritten.
            _Cols.Imagen_Id = GetNext_Identity()
            '
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            oInsert.Table = "Eco_Articulo_Imagenes"
            '
            oInsert.Into("Imagen_Id", New TValue(_Cols.Imagen_Id))
            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            oInsert.Into("Imagen_Path", New TValue(_Cols.Imagen_Path))
            oInsert.Into("Imagen_Principal", New TValue(_Cols.Imagen_Principal))
            ' The update date comes from the local clock at the moment of the call, not from the
            ' record.
            oInsert.Into("Imagen_Fec_Actualizacion", New TValue(Now()))
            '
            If oInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Public Overrides Function Modify() As Boolean
        Try
            Dim oModify As New TUpdate(_Transaccion.Conexion)
            oModify.Table = "Eco_Articulo_Imagenes"
            ' Only the path and the main-picture flag change; the row is located by company and
            ' picture id, so Articulo_Id is never moved to another article here.
            oModify.SetValue("Imagen_Path", New TValue(_Cols.Imagen_Path))
            oModify.SetValue("Imagen_Principal", New TValue(_Cols.Imagen_Principal))
            oModify.SetValue("Imagen_Fec_Actualizacion", New TValue(Now()))
            '
            oModify.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oModify.Where(New TField("Imagen_Id"), , New TValue(_Cols.Imagen_Id))
            '
            If oModify.Execute Then
                Return True
            Else
                Save_Msg(Me, oModify.MSG_Error, "Modify")
                _MsgError = oModify.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Public Overrides Function Remove() As Boolean
        Try
            Dim oDelete As New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Eco_Articulo_Imagenes"
            oDelete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            ' Rows are matched by company and picture id, so only that picture is deleted.
            oDelete.Where(New TField("Imagen_Id"), , New TValue(_Cols.Imagen_Id))
            '
            If oDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Public Function RemoveByArticulo(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        ' Deletes every picture of one article in one company, using the parameters only and
        ' ignoring _Cols; failures are logged under the label "Remove".
        Try
            Dim oDelete As New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Eco_Articulo_Imagenes"
            oDelete.Where(New TField("Emp_Id"), , New TValue(pEmp_Id))
            oDelete.Where(New TField("Articulo_Id"), , New TValue(pArticulo_Id))
            '
            If oDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oSel As New TQuery(_Transaccion.Conexion)
            oSel.Selected(New TField("A", "Emp_Id"))
            oSel.Selected(New TField("A", "Imagen_Id"))
            oSel.Selected(New TField("A", "Emp_Id"))
            oSel.Selected(New TField("A", "Articulo_Id"))
            oSel.Selected(New TField("A", "Imagen_Path"))
            oSel.Selected(New TField("A", "Imagen_Principal"))
            oSel.Selected(New TField("A", "Imagen_Fec_Actualizacion"))
            '
            oSel.From(New TFrom("Eco_Articulo_Imagenes", "A", True))
            '
            oSel.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            oSel.Where(New TField("Imagen_Id"), , New TValue(_Cols.Imagen_Id))
            oSel.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            If oSel.Open Then
                If oSel.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so the new result is expected to be the
                    ' first table; Clear runs before it is added.
                    Clear()
                    _Data.Tables.Add(oSel.Data)
                    Record_Load()
                    Return True
                Else
                    ' When nothing matches, _Cols is reset, so Col no longer holds the values that
                    ' were searched for.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, oSel.MSG_Error, "ListKey")
                _MsgError = oSel.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            ' Ignores its filter and loads nothing, returning True every time.
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As List(Of TRegEcoArticuloImagenes)
        Try
            Dim oSel As New TQuery(_Transaccion.Conexion)
            Dim oRegs As New List(Of TRegEcoArticuloImagenes)
            '
            oSel.Selected(New TField("A", "Imagen_Id", "Id"))
            oSel.Selected(New TField("A", "Articulo_Id", "Articulo"))
            oSel.Selected(New TField("A", "Imagen_Path", "Path"))
            oSel.Selected(New TField("A", "Imagen_Principal", "Principal"))
            oSel.From(New TFrom("Eco_Articulo_Imagenes", "A", True))
            oSel.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))
            oSel.Where(New TField("A", "Articulo_Id"), , New TValue(pArticulo_Id))
            '
            If oSel.Open Then
                If oSel.RowCount > 0 Then
                    For Each row As DataRow In oSel.Data.Rows
                        Dim oReg As New TRegEcoArticuloImagenes
                        '
                        oReg.Imagen_Id = row("Id")
                        oReg.Articulo_Id = row("Articulo")
                        oReg.Imagen_Path = row("Path")
                        oReg.Imagen_Principal = row("Principal")
                        oRegs.Add(oReg)
                    Next
                Else
                    ' An empty result and a failed query both give Nothing rather than an empty
                    ' list, and a failed query leaves _MsgError untouched, so callers must test
                    ' for Nothing.
                    oRegs = Nothing
                End If
            Else
                oRegs = Nothing
            End If
            Return oRegs
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    '
    Public Function Imagenes_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaImagenes As List(Of TRegArticuloImagen)) As Boolean
        Try
            ' One update object is reused; Clear resets its table, values and conditions so they
            ' do not build up from earlier items.
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            '
            For Each oRegImagen As TRegArticuloImagen In pListaImagenes
                oUpdate.Clear()
                oUpdate.Table = "Eco_Articulo_Imagenes"
                oUpdate.SetValue("Imagen_Path", New TValue(oRegImagen.Path))
                oUpdate.SetValue("Imagen_Principal", New TValue(oRegImagen.Principal))
                oUpdate.Where(New TField("Emp_Id"), , New TValue(pEmp_Id))
                oUpdate.Where(New TField("Imagen_Id"), , New TValue(oRegImagen.Imagen_Id))
                oUpdate.Where(New TField("Articulo_Id"), , New TValue(oRegImagen.Articulo_Id))


                If oUpdate.Execute Then
                    ' This is an upsert: when the update touches no row, the same item is
                    ' inserted. For example, an item with Imagen_Id 5 that is not yet stored for
                    ' its article matches nothing and is inserted with id 5. Ids come from the
                    ' list rather than from GetNext_Identity, and neither branch sets the update
                    ' date.
                    If oUpdate.RowAfected = 0 Then
                        Dim oInsert As New TInsert(_Transaccion.Conexion)
                        oInsert.Table = "Eco_Articulo_Imagenes"
                        oInsert.Into("Emp_Id", New TValue(pEmp_Id))
                        oInsert.Into("Articulo_Id", New TValue(oRegImagen.Articulo_Id))
                        oInsert.Into("Imagen_Id", New TValue(oRegImagen.Imagen_Id))
                        oInsert.Into("Imagen_Path", New TValue(oRegImagen.Path))
                        oInsert.Into("Imagen_Principal", New TValue(oRegImagen.Principal))
                        If Not oInsert.Execute Then
                            Save_Msg(Me, oInsert.MSG_Error, "Insert")
                            _MsgError = oInsert.MSG_Error
                            ' Returns at the first failing item without processing the rest; an
                            ' empty list returns True without touching the table.
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                    _MsgError = oUpdate.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    '
    Protected Overrides Sub Record_Load()
        ' Only the first row of the first table is copied. Imagen_Path maps DBNull to an empty
        ' string, while the other columns are assigned directly.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Imagen_Id = .Item("Imagen_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Imagen_Principal = .Item("Imagen_Principal")
            _Cols.Fec_Actualizacion = .Item("Imagen_Fec_Actualizacion")
            _Cols.Imagen_Path = IIf(Not IsDBNull(.Item("Imagen_Path")), .Item("Imagen_Path"), "")
        End With
    End Sub
    '
    Protected Overrides Function GetNext_Identity() As Long
        Dim oSel As New TQuery(_Transaccion.Conexion)
        oSel.Selected(New TMax(New TField("A", "Imagen_Id"), "Maximo"))
        oSel.From(New TFrom("Eco_Articulo_Imagenes", "A", True))
        oSel.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
        '
        If oSel.Open Then
            ' MAX over a company with no pictures yields NULL, so its first picture gets id 1.
            If IsDBNull(oSel.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return oSel.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Throws instead of returning a value; Insert's Catch turns this into a False result
            ' with the query's message in _MsgError.
            Throw New Exception(oSel.MSG_Error)
        End If
    End Function
End Class
