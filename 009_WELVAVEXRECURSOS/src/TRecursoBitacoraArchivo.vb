' Stores and reads the attached-file rows of the Recurso_Bitacora_Detalle_Archivo table through
' the TManagerTable base, building each statement with the TInsert, TUpdate, TDelete or TQuery
' builder on the connection of the current _Transaccion. The Col record is shared state: it
' supplies the values every statement reads, and a key lookup fills it with the stored row. A row
' is identified by Consecutivo_id, Detalle_id and Archivo_id together, and Insert numbers
' Archivo_id itself within the first two. Insert, Modify, Remove, ListKey and List report failure
' by returning False, storing the message in _MsgError and logging it through MENSAJES, instead of
' throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRecursoBitacoraArchivo
    Inherits TManagerTable
    
    ''' <summary>
    ''' Callers fill this record before calling Insert, Modify, Remove or ListKey. ListKey
    ''' overwrites it with the stored row, and List resets it. Replacing it through Col changes the
    ''' object that every later statement reads.
    ''' </summary>
    Private _Cols As New TRegRecursoBitacoraArchivo
    
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    
    Public Property Col As TRegRecursoBitacoraArchivo
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegRecursoBitacoraArchivo)
            Me._Cols = value
        End Set
    End Property
    
    ''' <summary>
    ''' Consecutivo_id and Detalle_id must already be set, because GetNext_Identity filters on them
    ''' to number the new file.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            With New TInsert(Me._Transaccion.Conexion)
                ' The new id is written into the record before the insert runs, so the caller can
                ' read Archivo_id afterwards. If Execute then fails, the record still holds the id
                ' that was not stored.
                Me._Cols.Archivo_id = Me.GetNext_Identity()
                
                ' Each "@" in the stored name becomes the new id, so "doc_@.pdf" with id 4 becomes
                ' "doc_4.pdf". This step must come after the identity is assigned. If the name is
                ' Nothing, the call throws and the Catch returns False.
                Me._Cols.Nombre_Almacenado = Me._Cols.Nombre_Almacenado.Replace("@", Me._Cols.Archivo_id)
                
                .Table = "Recurso_Bitacora_Detalle_Archivo"
                
                .Into("Consecutivo_id", New TValue(Me._Cols.Consecutivo_id))
                .Into("Detalle_id", New TValue(Me._Cols.Detalle_id))
                .Into("Archivo_id", New TValue(Me._Cols.Archivo_id))
                .Into("Emp_id", New TValue(Me._Cols.Emp_id))
                .Into("Recurso_id", New TValue(Me._Cols.Recurso_id))
                .Into("Archivo_Observacion", New TValue(Me._Cols.Observacion))
                .Into("Archivo_Ruta", New TValue(Me._Cols.Ruta))
                .Into("Archivo_Nombre_Original", New TValue(Me._Cols.Nombre_Original))
                .Into("Archivo_Nombre_Almacenado", New TValue(Me._Cols.Nombre_Almacenado))
                .Into("Archivo_Fecha", New TValue(Me._Cols.Fecha))
                
                If .Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Rewrites every non-key column of the row that matches all three key columns. The key columns
    ''' are only used in the filter, so this method cannot change them.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            With New TUpdate(Me._Transaccion.Conexion)
                
                .Table = "Recurso_Bitacora_Detalle_Archivo"
                
                .SetValue("Emp_id", New TValue(Me._Cols.Emp_id))
                .SetValue("Recurso_id", New TValue(Me._Cols.Recurso_id))
                .SetValue("Archivo_Observacion", New TValue(Me._Cols.Observacion))
                .SetValue("Archivo_Ruta", New TValue(Me._Cols.Ruta))
                .SetValue("Archivo_Nombre_Original", New TValue(Me._Cols.Nombre_Original))
                .SetValue("Archivo_Nombre_Almacenado", New TValue(Me._Cols.Nombre_Almacenado))
                .SetValue("Archivo_Fecha", New TValue(Me._Cols.Fecha))
                
                .Where(New TField("Consecutivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Consecutivo_id))
                .Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Detalle_id))
                .Where(New TField("Archivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Archivo_id))
                
                If .Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Update")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Deletes only the row that matches the full three-column key now held in Col.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            With New TDelete(Me._Transaccion.Conexion)
                .Table = "Recurso_Bitacora_Detalle_Archivo"
                
                .Where(New TField("Consecutivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Consecutivo_id))
                .Where(New TField("Detalle_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Detalle_id))
                .Where(New TField("Archivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Archivo_id))
                
                If .Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Reads the row for the full key into _Data, then copies it into Col through Record_Load.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                
                .Selected(New TField("A", "Consecutivo_id"))
                .Selected(New TField("A", "Detalle_id"))
                .Selected(New TField("A", "Archivo_id"))
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Recurso_id"))
                .Selected(New TField("A", "Archivo_Observacion"))
                .Selected(New TField("A", "Archivo_Ruta"))
                .Selected(New TField("A", "Archivo_Nombre_Original"))
                .Selected(New TField("A", "Archivo_Nombre_Almacenado"))
                .Selected(New TField("A", "Archivo_Fecha"))
                .From(New TFrom("Recurso_Bitacora_Detalle_Archivo", "A", True))
                
                .Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Consecutivo_id))
                .Where(New TField("A", "Detalle_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Detalle_id))
                .Where(New TField("A", "Archivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Archivo_id))
                
                If .Open Then
                    ' A query that ran but found nothing still returns False. It sets _Eof and
                    ' resets Col so values from an earlier lookup are not left behind.
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Clear runs before the result is added, so Tables(0) is this query's
                        ' table, which is the table Record_Load reads.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Me.Record_Load()
                        
                        Return True
                    Else
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    Me._MsgError = .MSG_Error
                    
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Returns a grid of all files of one detail, with the columns renamed Id, Nombre and
    ''' Observacion, for the caller to read from _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            With New TQuery(Me._Transaccion.Conexion)
                
                .Selected(New TField("A", "Archivo_id", "Id"))
                .Selected(New TField("A", "Archivo_Nombre_Almacenado", "Nombre"))
                .Selected(New TField("A", "Archivo_Observacion", "Observacion"))
                
                .From(New TFrom("Recurso_Bitacora_Detalle_Archivo", "A", True))
                
                ' Param.Bitacora is matched against Consecutivo_id and Param.Observacion against
                ' Detalle_id.
                .Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(Param.Bitacora))
                .Where(New TField("A", "Detalle_id"), OperadoresFiltros.Igual, New TValue(Param.Observacion))
                
                If .Open Then
                    ' Unlike ListKey, an empty result still returns True, and _Eof tells the
                    ' caller there are no rows. Col is reset because a list loads no single
                    ' record.
                    Me._Eof = .RowCount <= 0
                    Me.Clear()
                    Me._Data.Tables.Add(.Data)
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Copies the first row of the first table in _Data into Col. It reads Rows(0) without a check,
    ''' so it relies on the caller having seen RowCount &gt; 0. The column names match the ListKey
    ''' select list.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        
        Me._Cols.Initialize()
        
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Consecutivo_id = .Item("Consecutivo_id")
            Me._Cols.Detalle_id = .Item("Detalle_id")
            Me._Cols.Archivo_id = .Item("Archivo_id")
            Me._Cols.Emp_id = .Item("Emp_id")
            Me._Cols.Recurso_id = .Item("Recurso_id")
            Me._Cols.Observacion = .Item("Archivo_Observacion")
            Me._Cols.Ruta = .Item("Archivo_Ruta")
            Me._Cols.Nombre_Original = .Item("Archivo_Nombre_Original")
            Me._Cols.Nombre_Almacenado = .Item("Archivo_Nombre_Almacenado")
            Me._Cols.Fecha = .Item("Archivo_Fecha")
            
        End With
    End Sub
    
    ''' <summary>
    ''' Computes the next Archivo_id as the highest existing id plus one, counted only within the
    ''' current Consecutivo_id and Detalle_id pair.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        With New TQuery(Me._Transaccion.Conexion)
            .Selected(New TMax(New TField("A", "Archivo_Id"), "Maximo"))
            .From(New TFrom("Recurso_Bitacora_Detalle_Archivo", "A", True))
            .Where(New TField("A", "Consecutivo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Consecutivo_id))
            .Where(New TField("A", "Detalle_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Detalle_id))
            
            If .Open Then
                ' When the pair has no files, MAX returns NULL and numbering starts at 1. If the
                ' existing ids are 1 and 3, the result is 4, so gaps left by removed files are
                ' never filled.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' Unlike the other methods, this one throws when the query fails. When it is
                ' called from Insert, Insert's Catch turns the exception into False and records
                ' the message.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function
End Class
