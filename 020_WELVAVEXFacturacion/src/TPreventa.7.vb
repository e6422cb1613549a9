' Writes the child rows of one pre-sale document into its detail tables, one method per table in
' the shared DataSet _Data. Each method checks that its source table is present and walks its
' rows. For each row it clears one reused TInsert, maps the row's columns onto the target table
' and runs it on the connection of _Transaccion. A Preventa_Id of -1 in a row is replaced by
' _Preventa_Id, so that field must be set before these methods run. The first failed insert or
' exception stores a message in _MsgError and returns False, which stops the remaining rows.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion.Constantes
Imports WELVAVEX.Facturacion.Estructuras

Partial Public Class TPreventa
  Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region " - Encabezado de Documento -"

#Region " - Insertar Detalle -"

  ''' <summary>
  ''' Copies each row of the "Observaciones" table into PV_Preventa_Detalle_Observacion. The key,
  ''' group, observation and value columns are copied unchanged, apart from the Preventa_Id
  ''' substitution. It returns True when the table is absent or has no rows.
  ''' </summary>
  Protected Function Insertar_Observaciones() As Boolean
    Try
      If _Data.Tables.Contains("Observaciones") Then
        ' A single insert builder serves every row. Clear at the top of the loop keeps the
        ' previous row's column list from leaking into the next statement.
        Dim Insertar As New TInsert(_Transaccion.Conexion)
        For Each Reg As DataRow In _Data.Tables("Observaciones").Rows
          Insertar.Clear()
          Insertar.Table = "PV_Preventa_Detalle_Observacion"
          Insertar.Into("Emp_Id", New TValue(Reg("Emp_Id")))
          Insertar.Into("TipoDoc_Id", New TValue(Reg("TipoDoc_Id")))
          Insertar.Into("Suc_Id", New TValue(Reg("Suc_Id")))
          ' -1 marks a row that belongs to the document being saved, whose id is only known after
          ' the header exists. For example, a row with Preventa_Id -1 is stored under the current
          ' _Preventa_Id, while a row holding 57 keeps 57.
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          Insertar.Into("GrupoObs_Id", New TValue(Reg("GrupoObs_Id")))
          Insertar.Into("Observ_Id", New TValue(Reg("Observ_Id")))
          Insertar.Into("Observ_Custom_Id", New TValue(Reg("Observ_Custom_Id")))

          Insertar.Into("FacObs_Valor", New TValue(Reg("FacObs_Valor")))
          Insertar.Into("FacObs_Nombre", New TValue(Reg("FacObs_Nombre")))
          Insertar.Into("FacObs_Resultado", New TValue(Reg("FacObs_Resultado")))
          Insertar.Into("FacObs_Fec_Actualizacion", New TValue(Reg("FacObs_Fec_Actualizacion")))

          ' The message joins the builder's error and its generated SQL text, so the caller sees
          ' the failing statement. Rows inserted before this one are not removed here.
          If Not Insertar.Execute Then
            _MsgError = "Observaciones " + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Observaciones " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies "Servicio" rows into PV_Preventa_Detalle_Servicio. It carries the service id and its
  ''' amount, tax and total exactly as they appear in the row, with no detail number column.
  ''' </summary>
  Protected Function Insertar_Detalle_Servicio() As Boolean
    Try
      If _Data.Tables.Contains("Servicio") Then
        Dim Insertar As New TInsert(_Transaccion.Conexion)
        Dim Reg As DataRow
        Dim Num_Reg As Integer = 0

        For Each Reg In _Data.Tables("Servicio").Rows
          Insertar.Clear()
          Num_Reg += 1
          Insertar.Table = "PV_Preventa_Detalle_Servicio"
          Insertar.Into("Emp_id", New TValue(Reg("Emp_Id")))
          Insertar.Into("TipoDoc_id", New TValue(Reg("TipoDoc_id")))
          Insertar.Into("Suc_id", New TValue(Reg("Suc_Id")))
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          Insertar.Into("Servicio_id", New TValue(Reg("Servicio_id")))
          Insertar.Into("Detalle_Monto", New TValue(Reg("Detalle_Monto")))
          Insertar.Into("Detalle_Impuesto", New TValue(Reg("Detalle_Impuesto")))
          Insertar.Into("Detalle_Total", New TValue(Reg("Detalle_Total")))
          If Not Insertar.Execute Then
            _MsgError = "Servicios" + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Servicios " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies "Pendiente_Entrega" rows into PV_Preventa_Detalle_Pendiente_Entrega, recording
  ''' quantities of articles still to be delivered.
  ''' </summary>
  Protected Function Insertar_Detalle_Pendiente_Entrega() As Boolean
    Try
      If _Data.Tables.Contains("Pendiente_Entrega") Then

        Dim Insertar As New TInsert(_Transaccion.Conexion)
        Dim Reg As DataRow
        Dim Num_Reg As Integer = 0

        For Each Reg In _Data.Tables("Pendiente_Entrega").Rows
          Insertar.Clear()
          Num_Reg += 1
          Insertar.Table = "PV_Preventa_Detalle_Pendiente_Entrega"
          Insertar.Into("Emp_id", New TValue(Reg("Emp_Id")))
          Insertar.Into("TipoDoc_id", New TValue(Reg("TipoDoc_id")))
          Insertar.Into("Suc_id", New TValue(Reg("Suc_Id")))
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          ' Detalle_Id is the 1-based position of the row in the source table, not a value taken
          ' from the row. The third row gets 3, and numbering restarts at 1 on every call.
          Insertar.Into("Detalle_Id", New TValue(Num_Reg))
          Insertar.Into("Articulo_id", New TValue(Reg("Articulo_id")))
          Insertar.Into("Detalle_Cantidad", New TValue(Reg("Detalle_Cantidad")))
          ' Delivered quantity always starts at 0, whatever the source row holds, so every pending
          ' line begins fully undelivered.
          Insertar.Into("Detalle_Entregado", New TValue(0))
          Insertar.Into("Detalle_Domicilio", New TValue(Reg("Detalle_Domicilio")))
          If Not Insertar.Execute Then
            _MsgError = "Pendiente_Entrega" + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Pendiente_Entrega " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies "Servicio_Impuesto" rows, the per-tax breakdown of services, into
  ''' PV_Preventa_Detalle_Servicio_Impuesto. Each row gets a sequential Detalle_Id, the same way the
  ''' pending-delivery rows do.
  ''' </summary>
  Protected Function Insertar_Detalle_Servicio_Impuesto() As Boolean
    Try
      If _Data.Tables.Contains("Servicio_Impuesto") Then
        Dim Insertar As New TInsert(_Transaccion.Conexion)
        Dim Reg As DataRow
        Dim Num_Reg As Integer = 0

        For Each Reg In _Data.Tables("Servicio_Impuesto").Rows
          Insertar.Clear()
          Num_Reg += 1
          Insertar.Table = "PV_Preventa_Detalle_Servicio_Impuesto"
          Insertar.Into("Emp_id", New TValue(Reg("Emp_Id")))
          Insertar.Into("TipoDoc_id", New TValue(Reg("TipoDoc_id")))
          Insertar.Into("Suc_id", New TValue(Reg("Suc_Id")))
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          Insertar.Into("Detalle_Id", New TValue(Num_Reg))
          Insertar.Into("Servicio_id", New TValue(Reg("Servicio_id")))
          Insertar.Into("Impuesto_Id", New TValue(Reg("Impuesto_Id")))
          Insertar.Into("Impuesto_Porc", New TValue(Reg("Impuesto_Porc")))
          Insertar.Into("Impuesto_Monto", New TValue(Reg("Impuesto_Monto")))
          If Not Insertar.Execute Then
            _MsgError = "Servicio_Impuesto" + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Servicio_Impuesto " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies "Promocion" rows into PV_Preventa_Detalle_Promocion. The source table uses short column
  ''' names that are mapped to prefixed target columns.
  ''' </summary>
  Protected Function Insertar_Detalle_Promocion() As Boolean
    Try
      Dim Reg As DataRow
      Dim Num_Reg As Integer = 0
      Dim Insertar As New TInsert(_Transaccion.Conexion)
      If _Data.Tables.Contains("Promocion") Then
        For Each Reg In _Data.Tables("Promocion").Rows
          Insertar.Clear()
          Num_Reg += 1
          Insertar.Table = "PV_Preventa_Detalle_Promocion"
          Insertar.Into("Emp_Id", New TValue(Reg("Emp_Id")))
          Insertar.Into("TipoDoc_id", New TValue(Reg("TipoDoc_id")))
          Insertar.Into("Suc_Id", New TValue(Reg("Suc_Id")))
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          Insertar.Into("Detalle_Id", New TValue(Num_Reg))
          Insertar.Into("Articulo_Id", New TValue(Reg("Articulo_Id")))
          ' The source columns Tipo, Nombre and Precio become Promocion_Tipo, Promocion_Nombre and
          ' Promocion_Precio. Renaming a source column here would break the lookup at run time,
          ' not at compile time.
          Insertar.Into("Promocion_Tipo", New TValue(Reg("Tipo")))
          Insertar.Into("Promocion_Id", New TValue(Reg("Promocion_Id")))
          Insertar.Into("Promocion_Nombre", New TValue(Reg("Nombre")))
          Insertar.Into("Promocion_Precio", New TValue(Reg("Precio")))
          If Not Insertar.Execute Then
            _MsgError = "Promociones " + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Promocion " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies "Impuestos" rows, the per-article tax lines, into PV_Preventa_Detalle_Impuestos. It
  ''' keeps the applied percentage next to the original and exoneration percentages, and Detalle_Id
  ''' follows row order.
  ''' </summary>
  Protected Function Insertar_Detalle_Impuestos() As Boolean
    Try
      Dim Reg As DataRow
      Dim Num_Reg As Integer = 0
      Dim Insertar As New TInsert(_Transaccion.Conexion)
      If _Data.Tables.Contains("Impuestos") Then
        For Each Reg In _Data.Tables("Impuestos").Rows
          Insertar.Clear()
          Num_Reg += 1
          Insertar.Table = "PV_Preventa_Detalle_Impuestos"
          Insertar.Into("Emp_Id", New TValue(Reg("Emp_Id")))
          Insertar.Into("TipoDoc_id", New TValue(Reg("TipoDoc_id")))
          Insertar.Into("Suc_Id", New TValue(Reg("Suc_Id")))
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          Insertar.Into("Detalle_Id", New TValue(Num_Reg))
          Insertar.Into("Articulo_Id", New TValue(Reg("Articulo_Id")))
          Insertar.Into("Impuesto_Id", New TValue(Reg("Impuesto_Id")))
          Insertar.Into("Impuesto_Porc", New TValue(Reg("Porc")))
          Insertar.Into("Impuesto_Porc_Original", New TValue(Reg("Porc_Original")))
          Insertar.Into("Impuesto_Porc_Exoneracion", New TValue(Reg("Porc_Exoneracion")))
          ' Cant and Precio are optional in the source table. If reading Cant raises, neither
          ' column is added. If only Precio raises, Cant is kept and Precio is left out. In both
          ' cases the row is still inserted with the remaining columns.
          Try
            Insertar.Into("Impuesto_Cant", New TValue(Reg("Cant")))
            Insertar.Into("Impuesto_Precio", New TValue(Reg("Precio")))
          Catch ex As Exception

          End Try
          If Not Insertar.Execute Then
            _MsgError = "Impuestos " + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Impuestos " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies "Gasto" rows into PV_Preventa_Gasto. It maps the short columns Valor, Monto, Impuesto
  ''' and Total to their Gasto_ prefixed targets and numbers the rows in order.
  ''' </summary>
  Protected Function Insertar_Detalle_Gasto() As Boolean
    Try
      Dim Reg As DataRow
      Dim Num_Reg As Integer = 0
      Dim Insertar As New TInsert(_Transaccion.Conexion)
      If _Data.Tables.Contains("Gasto") Then
        For Each Reg In _Data.Tables("Gasto").Rows
          Insertar.Clear()
          Num_Reg += 1
          Insertar.Table = "PV_Preventa_Gasto"
          Insertar.Into("Emp_Id", New TValue(Reg("Emp_Id")))
          Insertar.Into("Suc_Id", New TValue(Reg("Suc_Id")))
          Insertar.Into("TipoDoc_id", New TValue(Reg("TipoDoc_id")))
          If Reg("Preventa_Id") = -1 Then
            Insertar.Into("Preventa_Id", New TValue(_Preventa_Id))
          Else
            Insertar.Into("Preventa_Id", New TValue(Reg("Preventa_Id")))
          End If
          Insertar.Into("Detalle_Id", New TValue(Num_Reg))
          Insertar.Into("Articulo_Id", New TValue(Reg("Articulo_Id")))
          Insertar.Into("Gasto_Id", New TValue(Reg("Gasto_Id")))
          Insertar.Into("Gasto_Valor", New TValue(Reg("Valor")))
          Insertar.Into("Gasto_Monto", New TValue(Reg("Monto")))
          Insertar.Into("Gasto_Impuesto", New TValue(Reg("Impuesto")))
          Insertar.Into("Gasto_Total", New TValue(Reg("Total")))
          If Not Insertar.Execute Then
            _MsgError = "Gasto " + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Gasto " + ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Stores survey answers in PV_Preventa_Encuesta. Unlike the other methods, it takes the company,
  ''' document type and branch keys from _Cols rather than from each row.
  ''' </summary>
  Protected Function Insertar_Encuesta() As Boolean
    Try
      Dim Reg As DataRow
      Dim Num_Reg As Integer = 0
      Dim Insertar As New TInsert(_Transaccion.Conexion)
      If _Data.Tables.Contains("Encuesta") Then
        For Each Reg In _Data.Tables("Encuesta").Rows
          Insertar.Clear()
          Num_Reg += 1

          Insertar.Table = "PV_Preventa_Encuesta"
          Insertar.Into("Emp_id", New TValue(_Cols.Emp_Id))
          Insertar.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
          Insertar.Into("Suc_id", New TValue(_Cols.Suc_Id))
          ' The document id is always _Preventa_Id here, with no -1 check, because the source rows
          ' carry no Preventa_Id.
          Insertar.Into("Preventa_id", New TValue(_Preventa_Id))
          Insertar.Into("Pregunta_id", New TValue(Reg("Pregunta_id")))
          ' Each row is stamped with the local time at the moment it is inserted, so rows in one
          ' call can differ by the time spent on earlier inserts.
          Insertar.Into("Detalle_Fecha", New TValue(Now))
          Insertar.Into("Detalle_Pregunta", New TValue(Reg("Pregunta")))
          Insertar.Into("Detalle_Respuesta", New TValue(Reg("Respuesta")))
          If Not Insertar.Execute Then
            _MsgError = "Encuesta" + Insertar.MSG_Error + " " + Insertar.SQL
            Return False
          End If
        Next
      End If
      Return True
    Catch ex As Exception
      _MsgError = "Encuesta" + ex.Message
      Return False
    End Try
  End Function

#End Region

#End Region

End Class
