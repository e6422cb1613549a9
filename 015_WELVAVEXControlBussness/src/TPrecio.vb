' Exposes the price tables as calls that each take a connection string. The tables covered are
' parameters, policies and their article, cost, exception, branch, type, zone and house links,
' import costs, article prices by branch and by supplier, formula types and rounding types. Every
' method checks the connection with ValidarConexion, builds a new table object over
' _Transaccion.Conexion, and loads key or record values into that object's Col. It then runs one
' table operation and reads back MSG_Error, Col or Data from the same instance. _Transaccion is
' inherited and shared by every method of a TPrecio, and each method closes its Conexion before
' returning. Table objects live only in locals, so nothing from one call's Col, Data or MSG_Error
' is seen by the next call.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Precio

''' <summary>
''' This is the business facade for price data, and every public method follows one shape. It
''' validates the connection string, builds a table object on _Transaccion.Conexion, runs one
''' operation, and closes the connection in Finally. Failures in the Try body come back as a message
''' string, an error DataSet, Nothing or -1, depending on the return type, and are never thrown to
''' the caller.
''' </summary>
Public Class TPrecio
    Inherits TControlBusiness

    ''' <summary>
    ''' No table object is created here. Each public method builds its own, so a TPrecio carries no
    ''' price data between calls beyond what the base class keeps.
    ''' </summary>
    Public Sub New()
        ' Passes GalvoVel.PrecioVB to TControlBusiness. ValidarConexion, _Transaccion and
        ' GenereDSError, used throughout, come from that base.
        MyBase.New(GalvoVel.PrecioVB)
    End Sub
#Region "Precio Parametro"
    ''' <summary>
    ''' Returns "" on success. It returns MSG_Error when Insert reports False, "Conexion invalid!"
    ''' when the connection check fails, or the exception message. Callers test for an empty string,
    ''' not for a flag.
    ''' </summary>
    Public Function PrecioParametro_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioParametro) As String
        ' Declared without New, so it stays Nothing on the failed-connection branch. Nothing on
        ' that branch reads it, so no null reference can arise there.
        Dim vTablaPrecio As TPrecioParametro
        ' The empty string is the success value. Only the failure branches write over it, so a
        ' successful Insert leaves the function result exactly as it was set here.
        PrecioParametro_Insert = ""
        Try
            ' A False result skips the table object, Col and Insert entirely, and goes straight to
            ' the Else text. The Finally still runs Close afterwards.
            If ValidarConexion(pConexion) Then
                ' The table object is built only after ValidarConexion succeeds, because it is
                ' bound to the connection that call set up on _Transaccion.
                vTablaPrecio = New TPrecioParametro(_Transaccion.Conexion)
                ' Col is replaced by the caller's record, so every value the insert writes comes
                ' from pDatos as given.
                vTablaPrecio.Col = pDatos
                ' Insert is written with parentheses here and without them in the other inserts.
                ' For a parameterless call in Visual Basic both forms do the same thing. MSG_Error
                ' is read only on a False result, so a successful insert never returns message
                ' text.
                If vTablaPrecio.Insert() = False Then
                    PrecioParametro_Insert = vTablaPrecio.MSG_Error
                End If
            Else
                ' Callers that compare against this marker must match it exactly, capital C and
                ' exclamation mark included. The article-by-branch and article-by-supplier regions
                ' use a different wording for the same condition.
                PrecioParametro_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception from ValidarConexion, the constructor, the Col assignment or Insert all
            ' lands here. A caller therefore gets plain text and cannot tell a thrown error from a
            ' MSG_Error result by its form.
            PrecioParametro_Insert = vEx.Message
        Finally
            ' Close runs on every path, including the failed-connection branch. An exception
            ' thrown by Close here is outside the Catch and reaches the caller.
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same result convention as the insert. The key fields inside pDatos decide which row
    ''' Modify touches.
    ''' </summary>
    Public Function PrecioParametro_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioParametro) As String
        ' Like the insert, the local is Nothing until a valid connection lets the constructor run,
        ' and it is never used outside that branch.
        Dim vTablaPrecio As TPrecioParametro
        ' An empty string again means success. Only a False from Modify, a failed connection check
        ' or an exception changes it.
        PrecioParametro_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametro(_Transaccion.Conexion)
                ' The caller's record replaces Col whole. This method does not read the stored row
                ' first, so Modify gets every field just as pDatos holds it, including any fields
                ' the caller left at their defaults.
                vTablaPrecio.Col = pDatos
                ' Modify is compared with False, the same test the insert uses. True leaves the
                ' starting "" in place.
                If vTablaPrecio.Modify = False Then
                    PrecioParametro_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioParametro_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Any failure in building the object, assigning Col or running Modify becomes the
            ' returned text. No exception escapes the Try to the caller.
            PrecioParametro_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove works from the key values placed on Col. Here that is Emp_Id.
    ''' </summary>
    Public Function PrecioParametro_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        ' Remains Nothing if the connection check fails. The delete work below only runs once an
        ' object exists.
        Dim vTablaPrecio As TPrecioParametro
        PrecioParametro_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametro(_Transaccion.Conexion)
                ' Emp_Id is the only field written before Remove. Every other field on Col holds
                ' whatever the TPrecioParametro constructor set.
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' A True result returns "". A False result returns MSG_Error. For example, pEmp_Id
                ' = 4 with Remove reporting False returns that instance's MSG_Error text.
                If vTablaPrecio.Remove = False Then
                    PrecioParametro_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioParametro_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' The exception text replaces the result, so Remove's own MSG_Error is never seen when
            ' Remove throws instead of returning False.
            PrecioParametro_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the filled record when ListKey finds a match. Nothing covers a failed connection
    ''' check, no match and an exception alike.
    ''' </summary>
    Public Function PrecioParametro_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer) As TRegPrecioParametro
        ' Used only after ValidarConexion succeeds. The returned record is this object's Col, so
        ' the local object and the caller's record are tied through that property.
        Dim vTablaPrecio As TPrecioParametro
        ' This default covers the If that has no Else. A failed connection check and a False
        ' ListKey both leave the function returning Nothing.
        PrecioParametro_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametro(_Transaccion.Conexion)
                ' Col is both the search key going in and the result coming out. ListKey reads
                ' Emp_Id from it, and on success the same object is returned.
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' ListKey's Boolean alone chooses between handing back Col and leaving Nothing. No
                ' message from the table reaches the caller either way.
                If vTablaPrecio.ListKey Then
                    PrecioParametro_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' The exception message is discarded. Only Nothing reaches the caller.
            PrecioParametro_ListKey = Nothing
        Finally
            ' Close runs after the result is assigned, so the record the caller receives was
            ' filled while the connection was still open.
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the table's Data on success. On any failure it returns what GenereDSError builds
    ''' from the message.
    ''' </summary>
    Public Function PrecioParametro_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' Built only on a valid connection. Its List call and its Data property are used together
        ' on the same instance.
        Dim vTablaPrecio As TPrecioParametro
        ' Every branch below assigns a DataSet, either Data or one built by GenereDSError, so this
        ' starting Nothing is replaced on each completed path.
        PrecioParametro_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametro(_Transaccion.Conexion)
                ' pParam is handed through unchanged, so ParamFilter and the table's List decide
                ' all filtering.
                If vTablaPrecio.List(pParam) Then
                    ' Data is read only after List reports True, so the caller gets the rows
                    ' produced by this call's List rather than any earlier state.
                    PrecioParametro_List = vTablaPrecio.Data
                Else
                    ' Wrapping MSG_Error keeps the return type a DataSet on failure. Callers tell
                    ' success from failure by inspecting the DataSet's contents, not by testing
                    ' for Nothing.
                    PrecioParametro_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                ' The connection marker goes through GenereDSError like any other failure text, so
                ' list callers find it in the same place as table errors.
                PrecioParametro_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            ' Exception text is wrapped in the same way. All three failure sources produce
            ' DataSets of the shape GenereDSError builds.
            PrecioParametro_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioParametro_List. Limiting rows to one company
    ''' depends entirely on what pParam carries.
    ''' </summary>
    Public Function PrecioParametro_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' The body matches PrecioParametro_List step for step. A change to filtering or error
        ' handling here must also be made there if the two are to keep returning the same result.
        Dim vTablaPrecio As TPrecioParametro
        PrecioParametro_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametro(_Transaccion.Conexion)
                ' pParam decides the result on its own. This method adds no company filter of its
                ' own before List runs.
                If vTablaPrecio.List(pParam) Then
                    PrecioParametro_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioParametro_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioParametro_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            ' Exceptions are wrapped rather than rethrown, as in the plain list.
            PrecioParametro_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Articulo Importacioncosto"
    ''' <summary>
    ''' On success, returns "ID:" followed by the new Articulo_Importacion_id, so callers parse the
    ''' id out of the text. Failure messages carry no such prefix.
    ''' </summary>
    Public Function PrecioArticuloImportacioncosto_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloImportacioncosto) As String
        ' Built only on a valid connection. The id returned on success is read back from this
        ' object's Col.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        ' Unlike the parameter insert, success never returns this empty string, because the Else
        ' below always replaces it with an "ID:" text.
        PrecioArticuloImportacioncosto_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                ' pDatos becomes Col, and Insert runs against it. The id reported afterwards comes
                ' from Col, not from pDatos directly.
                vTablaPrecio.Col = pDatos
                ' There are exactly two outcomes after Insert: MSG_Error text on False, or the
                ' "ID:" string on True.
                If vTablaPrecio.Insert() = False Then
                    PrecioArticuloImportacioncosto_Insert = vTablaPrecio.MSG_Error
                Else
                    ' The id is read from Col after Insert, so it reports whatever value Col holds
                    ' once Insert has run. Example: Col.Articulo_Importacion_id = 57 gives
                    ' "ID:57".
                    PrecioArticuloImportacioncosto_Insert = "ID:" & vTablaPrecio.Col.Articulo_Importacion_id
                End If
            Else
                ' Has the same text as the other failed-connection branches in this region. It
                ' lacks the "ID:" prefix, so a prefix test sorts it with the failures.
                PrecioArticuloImportacioncosto_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' The Catch also covers the concatenation that builds the "ID:" string. An exception
            ' there replaces the would-be id text with the exception message.
            PrecioArticuloImportacioncosto_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" on success. Unlike the insert, no id is reported.
    ''' </summary>
    Public Function PrecioArticuloImportacioncosto_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloImportacioncosto) As String
        ' Used only after the connection check. Modify and MSG_Error are read from this one
        ' instance.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        ' An empty string means success here, as in the parameter update. The id is not echoed
        ' back.
        PrecioArticuloImportacioncosto_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                ' No separate key argument is passed, so whatever key values pDatos carries are
                ' all Modify has to work with.
                vTablaPrecio.Col = pDatos
                ' A False from Modify returns MSG_Error. Otherwise the "" set above is returned.
                If vTablaPrecio.Modify = False Then
                    PrecioArticuloImportacioncosto_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloImportacioncosto_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Any thrown error becomes plain text, just as it does in the insert of this region.
            PrecioArticuloImportacioncosto_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Both key parts, Emp_Id and Articulo_Importacion_id, are set on Col before Remove.
    ''' </summary>
    Public Function PrecioArticuloImportacioncosto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Importacion_id As Integer) As String
        ' Nothing until the connection passes. Both key parts below are written to this instance's
        ' Col.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        PrecioArticuloImportacioncosto_Delete = ""
        Try
            ' A failed check returns the connection text and skips both key assignments and
            ' Remove.
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' No code runs between these two assignments and Remove, so their order does not
                ' matter. Remove sees both values together.
                vTablaPrecio.Col.Articulo_Importacion_id = pArticulo_Importacion_id
                ' True returns "". False returns MSG_Error. For example, Emp_Id 2 with import id
                ' 57 and Remove reporting False returns MSG_Error.
                If vTablaPrecio.Remove = False Then
                    PrecioArticuloImportacioncosto_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloImportacioncosto_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Exceptions from the constructor or from either key assignment also end here, not
            ' only those from Remove.
            PrecioArticuloImportacioncosto_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the record found by the two-part key. Otherwise it returns Nothing, whether the
    ''' cause was a failed connection check, no match or an exception.
    ''' </summary>
    Public Function PrecioArticuloImportacioncosto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Importacion_id As Integer) As TRegPrecioArticuloImportacioncosto
        ' Col on this object serves as both the two-part key going in and the record coming out.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        ' Nothing stays the result when the connection fails, when ListKey reports False, or when
        ' an exception occurs.
        PrecioArticuloImportacioncosto_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Articulo_Importacion_id = pArticulo_Importacion_id
                ' ListKey reads both key fields set just above. On True, the same Col object, now
                ' filled, is returned.
                If vTablaPrecio.ListKey Then
                    PrecioArticuloImportacioncosto_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' The exception text is dropped, so only Nothing reaches the caller.
            PrecioArticuloImportacioncosto_ListKey = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows List(pParam) leaves in Data. Otherwise it returns an error DataSet built
    ''' from MSG_Error, the "Conexion invalid!" text or an exception message.
    ''' </summary>
    Public Function PrecioArticuloImportacioncosto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        PrecioArticuloImportacioncosto_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                ' The whole filter comes from pParam. This method adds no company or import
                ' conditions of its own.
                If vTablaPrecio.List(pParam) Then
                    PrecioArticuloImportacioncosto_List = vTablaPrecio.Data
                Else
                    PrecioArticuloImportacioncosto_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioArticuloImportacioncosto_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            ' Wrapped like the other list failures, so callers inspect the DataSet rather than
            ' catching an exception.
            PrecioArticuloImportacioncosto_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after Ultimo(pParam) succeeds. Otherwise it returns an error DataSet carrying
    ''' MSG_Error, the connection text or the exception message.
    ''' </summary>
    Public Function PrecioArticuloImportacioncosto_Ultimo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' Built per call. Ultimo and Data are read from this same instance.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        PrecioArticuloImportacioncosto_Ultimo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                ' Ultimo takes the ParamFilter and reports success as a Boolean. Its rows are then
                ' read from Data in the same way List's rows are.
                If vTablaPrecio.Ultimo(pParam) Then
                    PrecioArticuloImportacioncosto_Ultimo = vTablaPrecio.Data
                Else
                    PrecioArticuloImportacioncosto_Ultimo = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioArticuloImportacioncosto_Ultimo = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            ' Any thrown error becomes an error DataSet, matching the list methods' failure shape.
            PrecioArticuloImportacioncosto_Ultimo = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the table's Data after a successful Generar for pEmpresa and pUsuario. Every failure
    ''' path returns whatever GenereDSError builds from the message.
    ''' </summary>
    Public Function PrecioArticuloImportacionCosto_Generar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pUsuario As String) As DataSet
        ' The only argument checks are the connection check above. pEmpresa and pUsuario reach
        ' Generar unchanged.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        ' Replaced on every completed path, either by Data or by a GenereDSError result.
        PrecioArticuloImportacionCosto_Generar = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)

                ' Generar signals success with an empty string. On any other result, the error
                ' DataSet is built from MSG_Error, not from the string Generar returned, so the
                ' caller sees MSG_Error's text.
                If vTablaPrecio.Generar(pEmpresa, pUsuario) = "" Then
                    ' The rows returned are whatever Generar left in Data. Generar's string result
                    ' is used only as the success test.
                    PrecioArticuloImportacionCosto_Generar = vTablaPrecio.Data
                Else
                    PrecioArticuloImportacionCosto_Generar = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioArticuloImportacionCosto_Generar = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            ' An exception in Generar or in reading Data becomes an error DataSet holding the
            ' exception text.
            PrecioArticuloImportacionCosto_Generar = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Autorizo's string unchanged. A failed connection check returns "Conexion invalid!".
    ''' </summary>
    Public Function PrecioArticuloImportacionCosto_Autorizo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pImportacion As Integer, ByVal pArticulo_Id As String) As String
        ' Created only after the connection check. Only its Autorizo result is read.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        ' Every path below assigns the result, so on success the caller gets Autorizo's string,
        ' even if that string is itself empty.
        PrecioArticuloImportacionCosto_Autorizo = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                ' The string Autorizo returns is the whole result. This method does not read
                ' MSG_Error.
                PrecioArticuloImportacionCosto_Autorizo = vTablaPrecio.Autorizo(pEmpresa, pImportacion, pArticulo_Id)
            Else
                PrecioArticuloImportacionCosto_Autorizo = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception replaces Autorizo's string with the exception text. Both are plain
            ' strings, so the caller reads them the same way.
            PrecioArticuloImportacionCosto_Autorizo = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Rechazo's string unchanged. A failed connection check returns "Conexion invalid!".
    ''' </summary>
    Public Function PrecioArticuloImportacionCosto_Rechazo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pImportacion As Integer, ByVal pArticulo_Id As String) As String
        ' Created only after the connection check. Only its Rechazo result is read.
        Dim vTablaPrecio As TPrecioArticuloImportacioncosto
        ' As in the Autorizo wrapper, each path assigns, and Rechazo's string is returned even
        ' when empty.
        PrecioArticuloImportacionCosto_Rechazo = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloImportacioncosto(_Transaccion.Conexion)
                ' The three arguments go to Rechazo in the same order Autorizo receives them:
                ' company, import, then the article id as a String.
                PrecioArticuloImportacionCosto_Rechazo = vTablaPrecio.Rechazo(pEmpresa, pImportacion, pArticulo_Id)
            Else
                PrecioArticuloImportacionCosto_Rechazo = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Thrown errors come back as text, in the same form as a failed-connection or Rechazo
            ' message.
            PrecioArticuloImportacionCosto_Rechazo = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Articulo ExcedenCosto"
    ''' <summary>
    ''' Returns "" on success and MSG_Error or another message otherwise. No id is reported for this
    ''' table.
    ''' </summary>
    Public Function PrecioArticuloExcedenCosto_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloExcedenCosto) As String
        ' Exists only on the valid-connection path. Insert and MSG_Error come from this instance.
        Dim vTablaPrecio As TPrecioArticuloExcedenCosto
        PrecioArticuloExcedenCosto_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloExcedenCosto(_Transaccion.Conexion)
                ' The caller's record becomes Col in full. Its key parts go to Insert exactly as
                ' set in pDatos.
                vTablaPrecio.Col = pDatos
                ' A False result returns MSG_Error. A True result leaves "", since this table's
                ' insert reports no id.
                If vTablaPrecio.Insert() = False Then
                    PrecioArticuloExcedenCosto_Insert = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloExcedenCosto_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Exceptions become the returned text. Callers test for "" to detect success.
            PrecioArticuloExcedenCosto_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message, the same convention as the other updates.
    ''' </summary>
    Public Function PrecioArticuloExcedenCosto_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloExcedenCosto) As String
        Dim vTablaPrecio As TPrecioArticuloExcedenCosto
        PrecioArticuloExcedenCosto_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloExcedenCosto(_Transaccion.Conexion)
                ' No key arguments exist, so the three key parts inside pDatos are all Modify has
                ' to work with.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioArticuloExcedenCosto_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloExcedenCosto_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioArticuloExcedenCosto_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The key has three parts: Emp_Id, Articulo_Importacion_id and Articulo_id. All three are set
    ''' on Col before Remove.
    ''' </summary>
    Public Function PrecioArticuloExcedenCosto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Importacion_id As Integer, ByVal pArticulo_id As Integer) As String
        ' Col on this object receives all three key parts before Remove runs.
        Dim vTablaPrecio As TPrecioArticuloExcedenCosto
        PrecioArticuloExcedenCosto_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloExcedenCosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Articulo_Importacion_id = pArticulo_Importacion_id
                ' The article id is the last key part set. Remove runs only after all three are in
                ' place.
                vTablaPrecio.Col.Articulo_id = pArticulo_id
                ' A False result returns MSG_Error, and True leaves "". For example, keys 1, 57
                ' and 903 with Remove reporting True return "".
                If vTablaPrecio.Remove = False Then
                    PrecioArticuloExcedenCosto_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloExcedenCosto_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioArticuloExcedenCosto_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same three-part key as the delete. The result is Nothing on a failed connection
    ''' check, no match or an exception.
    ''' </summary>
    Public Function PrecioArticuloExcedenCosto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Importacion_id As Integer, ByVal pArticulo_id As Integer) As TRegPrecioArticuloExcedenCosto
        ' Built only after a valid connection, with its Col used as both the key and the result.
        Dim vTablaPrecio As TPrecioArticuloExcedenCosto
        PrecioArticuloExcedenCosto_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloExcedenCosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Articulo_Importacion_id = pArticulo_Importacion_id
                vTablaPrecio.Col.Articulo_id = pArticulo_id
                ' On True the filled Col is returned. On False the Nothing set above stands, with
                ' no message passed on.
                If vTablaPrecio.ListKey Then
                    PrecioArticuloExcedenCosto_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' The exception text is dropped, so callers cannot tell an error from a missing row.
            PrecioArticuloExcedenCosto_ListKey = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data on success, or an error DataSet from GenereDSError on any failure.
    ''' </summary>
    Public Function PrecioArticuloExcedenCosto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' Used once for List. Its Data or MSG_Error is read right after that call.
        Dim vTablaPrecio As TPrecioArticuloExcedenCosto
        PrecioArticuloExcedenCosto_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloExcedenCosto(_Transaccion.Conexion)
                ' pParam carries every filter condition. This method adds nothing to it.
                If vTablaPrecio.List(pParam) Then
                    PrecioArticuloExcedenCosto_List = vTablaPrecio.Data
                Else
                    PrecioArticuloExcedenCosto_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioArticuloExcedenCosto_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioArticuloExcedenCosto_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica"
    ''' <summary>
    ''' On success, returns "ID:" followed by Politica_Id as held by Col after Insert. Example:
    ''' Politica_Id = 12 gives "ID:12".
    ''' </summary>
    Public Function PrecioPolitica_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioPolitica) As String
        ' Built per call. The Politica_Id reported on success is read from its Col.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' The whole record goes to Col, so Insert sees the caller's values, including
                ' whatever Politica_Id they hold before the call.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Insert() = False Then
                    PrecioPolitica_Insert = vTablaPrecio.MSG_Error
                Else
                    ' The & operator turns Politica_Id into text. To get the number back, a caller
                    ' removes the first three characters: "ID:305" leaves "305".
                    PrecioPolitica_Insert = "ID:" & vTablaPrecio.Col.Politica_Id
                End If
            Else
                PrecioPolitica_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception from the concatenation above lands here too, replacing the id text with
            ' the exception message.
            PrecioPolitica_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds, otherwise MSG_Error, "Conexion invalid!" or an exception
    ''' message. No id is echoed back, unlike in the policy insert.
    ''' </summary>
    Public Function PrecioPolitica_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPolitica) As String
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' The record's own Emp_Id and Politica_Id are all Modify has to work with, since
                ' no separate key arguments exist.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPolitica_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPolitica_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPolitica_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        ' Nothing until the connection passes. The two key parts are then written to its Col.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' Politica_Id is set after Emp_Id. Nothing runs in between, so Remove sees both
                ' values.
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                If vTablaPrecio.Remove = False Then
                    PrecioPolitica_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPolitica_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Thrown errors come back as the returned string, not as exceptions.
            PrecioPolitica_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up by Emp_Id and Politica_Id. The result is Nothing on a failed connection check, no
    ''' match or an exception.
    ''' </summary>
    Public Function PrecioPolitica_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As TRegPrecioPolitica
        ' This instance's Col is filled by ListKey and returned on success.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' A True result returns Col. A False result leaves Nothing and drops MSG_Error.
                If vTablaPrecio.ListKey Then
                    PrecioPolitica_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' Like the other key lookups, the exception text does not reach the caller.
            PrecioPolitica_ListKey = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioPolitica_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' Filtering rests entirely on pParam.
                If vTablaPrecio.List(pParam) Then
                    PrecioPolitica_List = vTablaPrecio.Data
                Else
                    PrecioPolitica_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPolitica_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPolitica_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after UltimoOrden(pParam) succeeds, or an error DataSet otherwise.
    ''' </summary>
    Public Function PrecioPolitica_UltimoOrden(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' Used for one UltimoOrden call and then for Data or MSG_Error.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_UltimoOrden = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' UltimoOrden takes the ParamFilter and returns a success Boolean, following the
                ' same pattern as List.
                If vTablaPrecio.UltimoOrden(pParam) Then
                    PrecioPolitica_UltimoOrden = vTablaPrecio.Data
                Else
                    PrecioPolitica_UltimoOrden = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPolitica_UltimoOrden = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            ' Exceptions become an error DataSet, as in the list methods.
            PrecioPolitica_UltimoOrden = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Listar hands back a DataSet directly rather than a success flag. A Nothing result counts as
    ''' failure and becomes an error DataSet built from MSG_Error.
    ''' </summary>
    Public Function PrecioPolitica_Listar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pZona As Integer, ByVal pSucursal As Integer) As DataSet
        ' Built only on a valid connection. Its MSG_Error is read when Listar yields Nothing.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Listar = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' The three integers go to Listar in the order company, zone, branch.
                If vTablaPrecio.Listar(pEmpresa, pZona, pSucursal) IsNot Nothing Then
                    PrecioPolitica_Listar = vTablaPrecio.Listar(pEmpresa, pZona, pSucursal)
                Else
                    ' MSG_Error is read from the instance whose Listar returned Nothing, so the
                    ' message describes that failed call.
                    PrecioPolitica_Listar = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPolitica_Listar = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPolitica_Listar = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Siguiente's string unchanged for the given company, zone, branch and policy. A
    ''' failed connection check returns "Conexion invalid!".
    ''' </summary>
    Public Function PrecioPolitica_Siguiente(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pZona As Integer, ByVal pSucursal As Integer, ByVal pPolitica As Integer) As String
        ' Created only after the connection check. Siguiente's string is taken as the result.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Siguiente = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' The four integers go in the order company, zone, branch, policy. All four are
                ' Integer, so swapping pZona and pSucursal at a call site would still compile.
                PrecioPolitica_Siguiente = vTablaPrecio.Siguiente(pEmpresa, pZona, pSucursal, pPolitica)
            Else
                PrecioPolitica_Siguiente = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception's message replaces Siguiente's string. The caller reads both as plain
            ' text.
            PrecioPolitica_Siguiente = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Primero's string unchanged. A failed connection check returns "Conexion invalid!".
    ''' </summary>
    Public Function PrecioPolitica_Primero(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPolitica As Integer) As String
        ' Created only after the connection check. Primero's string is taken as the result.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Primero = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' Primero takes only company and policy, with no zone or branch, unlike Siguiente
                ' and Anterior.
                PrecioPolitica_Primero = vTablaPrecio.Primero(pEmpresa, pPolitica)
            Else
                PrecioPolitica_Primero = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Primero = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the string from TPrecioPolitica.Ultimo(pEmpresa, pPolitica). This is a different
    ''' overload from the ParamFilter-based Ultimo on the import-cost table.
    ''' </summary>
    Public Function PrecioPolitica_Ultimo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPolitica As Integer) As String
        ' Created per call. Only Ultimo's string result is read.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Ultimo = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' This two-integer call returns a String. The import-cost Ultimo takes a
                ' ParamFilter and fills Data instead.
                PrecioPolitica_Ultimo = vTablaPrecio.Ultimo(pEmpresa, pPolitica)
            Else
                PrecioPolitica_Ultimo = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Ultimo = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Posicion's string unchanged. pPosicion passes through as given.
    ''' </summary>
    Public Function PrecioPolitica_Posicion(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pPolitica As Integer, ByVal pPosicion As Integer) As String
        ' Created per call. Only Posicion's string result is read.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Posicion = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' Arguments go in the order company, policy, position. No range check is made on
                ' pPosicion before the call.
                PrecioPolitica_Posicion = vTablaPrecio.Posicion(pEmpresa, pPolitica, pPosicion)
            Else
                PrecioPolitica_Posicion = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Exception text becomes the result, in the same form as Posicion's own string.
            PrecioPolitica_Posicion = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Calls Reordena_Politica(pEmpresa), which is the same call as PrecioPolitica_Reordenar.
    ''' Either name gives the same result.
    ''' </summary>
    Public Function PrecioPolitica_Reordena(ByVal pConexion As String, ByVal pEmpresa As Integer) As String
        ' Created only after the connection check. Reordena_Politica's string is returned.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Reordena = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' Only the company is passed, so Reordena_Politica receives no policy id.
                PrecioPolitica_Reordena = vTablaPrecio.Reordena_Politica(pEmpresa)
            Else
                PrecioPolitica_Reordena = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Reordena = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Mirrors PrecioPolitica_Siguiente with the same four arguments, passed to Anterior instead.
    ''' </summary>
    Public Function PrecioPolitica_Anterior(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pZona As Integer, ByVal pSucursal As Integer, ByVal pPolitica As Integer) As String
        ' Created only after the connection check. Anterior's string is returned.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Anterior = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' The argument order is company, zone, branch, policy, the same as Siguiente's.
                PrecioPolitica_Anterior = vTablaPrecio.Anterior(pEmpresa, pZona, pSucursal, pPolitica)
            Else
                PrecioPolitica_Anterior = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Anterior = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Identical body to PrecioPolitica_Reordena.
    ''' </summary>
    Public Function PrecioPolitica_Reordenar(ByVal pConexion As String, ByVal pEmpresa As Integer) As String
        ' Created only after the connection check. The call below is the same one
        ' PrecioPolitica_Reordena makes.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Reordenar = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' A change to the arguments passed here must also be made in
                ' PrecioPolitica_Reordena if the two are to keep behaving the same.
                PrecioPolitica_Reordenar = vTablaPrecio.Reordena_Politica(pEmpresa)
            Else
                PrecioPolitica_Reordenar = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Reordenar = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPolitica_List. Only pParam can narrow the rows.
    ''' </summary>
    Public Function PrecioPolitica_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        ' Built per call. List runs with the caller's filter unchanged.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' No company condition is added here, so a pParam without one returns the same
                ' rows as PrecioPolitica_List.
                If vTablaPrecio.List(pParam) Then
                    PrecioPolitica_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPolitica_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPolitica_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPolitica_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Calculo's string unchanged. A failed connection check returns "Conexion invalid!".
    ''' </summary>
    Public Function PrecioPolitica_Calculo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pPolitica As Integer) As String
        ' Created only after the connection check. Calculo's string is returned.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Calculo = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' The argument order is company, branch, policy, with no zone. That differs from
                ' Siguiente and Anterior, which put the zone second.
                PrecioPolitica_Calculo = vTablaPrecio.Calculo(pEmpresa, pSucursal, pPolitica)
            Else
                PrecioPolitica_Calculo = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception's text replaces Calculo's result.
            PrecioPolitica_Calculo = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' pManual defaults to False and is passed to Revisa as given. A failed connection check returns
    ''' "Conexion invalid!".
    ''' </summary>
    Public Function PrecioPolitica_Revisa(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pPolitica As Integer, Optional ByVal pManual As Boolean = False) As String
        ' Created only after the connection check. Revisa's string is returned.
        Dim vTablaPrecio As TPrecioPolitica
        PrecioPolitica_Revisa = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPolitica(_Transaccion.Conexion)
                ' This method does not check the string Revisa returns. Only a failed connection
                ' or an exception substitutes text of its own.
                PrecioPolitica_Revisa = vTablaPrecio.Revisa(pEmpresa, pSucursal, pPolitica, pManual)
            Else
                PrecioPolitica_Revisa = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPolitica_Revisa = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Articulo"
    ''' <summary>
    ''' Inserts one record per row of the first table in pDatos. An empty table inserts nothing and
    ''' returns "". A missing table or a null pDatos raises an exception, and its message is
    ''' returned.
    ''' </summary>
    Public Function PrecioPoliticaArticulo_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaArticulo
        ' Created before the Try, so it exists even when the connection check fails, though only
        ' the loop uses it.
        Dim vReg As New TRegPrecioPoliticaArticulo
        ' The loop variable for the rows below. Its DataRow type lets the string indexers read
        ' columns by name.
        Dim vRow As DataRow
        PrecioPoliticaArticulo_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table object serves every row. MSG_Error is read from this instance after
                ' each failed Insert.
                vTablaPadre = New TPrecioPoliticaArticulo(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    ' Row values convert implicitly to the record's field types. A DBNull or a
                    ' value that cannot convert raises an exception, which ends the loop and
                    ' returns that message. Rows before it have already been sent to Insert.
                    vReg.Emp_Id = vRow("Emp_Id")
                    ' DataTable column lookup by name ignores case, so "Politica_id" also finds a
                    ' column named Politica_Id.
                    vReg.Politica_Id = vRow("Politica_id")
                    ' The row's value goes to Articulo_Id as it comes. The record field's type
                    ' decides how it converts.
                    vReg.Articulo_Id = vRow("Articulo_Id")
                    ' Here the row column and the record field share a name. The cost insert, by
                    ' contrast, maps Politica_Costo_Monto_Aplicar onto Monto_Aplicar.
                    vReg.Politica_Articulo_Monto_Aplicar = vRow("Politica_Articulo_Monto_Aplicar")

                    ' The single vReg object is reused. Each row overwrites its fields and then
                    ' hands the same instance to Col.
                    vTablaPadre.Col = vReg

                    ' A failed row does not stop the loop, and a later successful row does not
                    ' clear the message. The result holds the last failure only. Example: with
                    ' rows 1 and 3 failing and row 2 succeeding, the method returns row 3's
                    ' MSG_Error.
                    If vTablaPadre.Insert = False Then
                        PrecioPoliticaArticulo_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaArticulo_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Handles a null pDatos, a missing Tables(0), a missing column or a failed conversion.
            ' Rows inserted before the failure remain inserted.
            PrecioPoliticaArticulo_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates a single record. Unlike the insert, it does not read from a DataSet.
    ''' </summary>
    Public Function PrecioPoliticaArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaArticulo) As String
        ' Built only after the connection check, for a single Modify.
        Dim vTablaPrecio As TPrecioPoliticaArticulo
        PrecioPoliticaArticulo_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticulo(_Transaccion.Conexion)
                ' One record replaces Col. Its key values are all Modify has to work with.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaArticulo_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaArticulo_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaArticulo_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPoliticaArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        ' Col receives the company and policy before Remove runs.
        Dim vTablaPrecio As TPrecioPoliticaArticulo
        PrecioPoliticaArticulo_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticulo(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                If vTablaPrecio.Remove = False Then
                    ' A False from Remove returns MSG_Error. Otherwise "" is returned.
                    PrecioPoliticaArticulo_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaArticulo_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaArticulo_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The key has three parts, and the article id is a String here.
    ''' </summary>
    Public Function PrecioPoliticaArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer, ByVal pArticulo_id As String) As TRegPrecioPoliticaArticulo
        ' Col on this object carries the three-part key in and the found record out.
        Dim vTablaPrecio As TPrecioPoliticaArticulo
        PrecioPoliticaArticulo_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticulo(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' The article id is set last. ListKey sees all three parts once this line has run.
                vTablaPrecio.Col.Articulo_Id = pArticulo_id
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaArticulo_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' As in the other key lookups, the exception text is dropped and Nothing is returned.
            PrecioPoliticaArticulo_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data on success, or an error DataSet on any failure.
    ''' </summary>
    Public Function PrecioPoliticaArticulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaArticulo
        PrecioPoliticaArticulo_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticulo(_Transaccion.Conexion)
                ' pParam alone decides which rows come back.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaArticulo_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaArticulo_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaArticulo_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaArticulo_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaArticulo_List.
    ''' </summary>
    Public Function PrecioPoliticaArticulo_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaArticulo
        PrecioPoliticaArticulo_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticulo(_Transaccion.Conexion)
                ' This is the same call with the same filter as PrecioPoliticaArticulo_List. The
                ' two stay equal only while both bodies are unchanged.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaArticulo_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaArticulo_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaArticulo_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaArticulo_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Costo"
    ''' <summary>
    ''' Inserts one record per row of the first table. Required columns are Emp_Id, Politica_id,
    ''' Costo_Inicial, Costo_Final and Politica_Costo_Monto_Aplicar. An empty table returns "".
    ''' </summary>
    Public Function PrecioPoliticaCosto_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaCosto
        ' One record object is reused for every row, as in the other row-by-row inserts.
        Dim vReg As New TRegPrecioPoliticaCosto
        Dim vRow As DataRow

        PrecioPoliticaCosto_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table instance handles every row, and MSG_Error is read from it after each
                ' failure.
                vTablaPadre = New TPrecioPoliticaCosto(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    ' Emp_Id has the same spelling in the row and the record, so this column must
                    ' exist under that name.
                    vReg.Emp_Id = vRow("Emp_Id")
                    vReg.Politica_Id = vRow("Politica_id")
                    ' Column names differ from the fields they fill: Costo_Inicial feeds
                    ' CostoInicial, Costo_Final feeds CostoFinal, and Politica_Costo_Monto_Aplicar
                    ' feeds Monto_Aplicar.
                    vReg.CostoInicial = vRow("Costo_Inicial")
                    ' Nothing here compares the two bounds. A row with Costo_Inicial 100 and
                    ' Costo_Final 0 reaches Insert as given.
                    vReg.CostoFinal = vRow("Costo_Final")
                    vReg.Monto_Aplicar = vRow("Politica_Costo_Monto_Aplicar")

                    ' Col is reassigned to vReg for each row, so Insert always sees the current
                    ' row's values.
                    vTablaPadre.Col = vReg

                    ' A failed row does not stop the loop, and only the latest failure's message
                    ' is returned.
                    If vTablaPadre.Insert = False Then
                        ' For example, with rows 2 and 4 of four failing, the result is row 4's
                        ' MSG_Error.
                        PrecioPoliticaCosto_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaCosto_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' A missing column stops the loop at the first row that lacks it. Earlier rows stay
            ' inserted.
            PrecioPoliticaCosto_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioPoliticaCosto_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaCosto) As String
        Dim vTablaPrecio As TPrecioPoliticaCosto
        PrecioPoliticaCosto_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCosto(_Transaccion.Conexion)
                ' The cost range fields travel inside pDatos, so Modify uses whatever CostoInicial
                ' and CostoFinal the record carries.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaCosto_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaCosto_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaCosto_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Remove succeeds, otherwise a failure text. Only Emp_Id and Politica_Id are
    ''' placed on Col, while this table's ListKey also sets CostoInicial.
    ''' </summary>
    Public Function PrecioPoliticaCosto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        Dim vTablaPrecio As TPrecioPoliticaCosto
        PrecioPoliticaCosto_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' A False result returns MSG_Error. A True result returns "".
                If vTablaPrecio.Remove = False Then
                    PrecioPoliticaCosto_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaCosto_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaCosto_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The key includes CostoInicial as a Double. It is placed on Col exactly as passed, with no
    ''' rounding here.
    ''' </summary>
    Public Function PrecioPoliticaCosto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer, ByVal pCostoInicial As Double) As TRegPrecioPoliticaCosto
        ' Col on this object holds the three-part key, and on success it is returned as the
        ' result.
        Dim vTablaPrecio As TPrecioPoliticaCosto
        PrecioPoliticaCosto_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                vTablaPrecio.Col.CostoInicial = pCostoInicial
                ' A False result leaves Nothing. For example, keys 1, 7 and 10.5 with no match
                ' return Nothing.
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaCosto_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' The exception message is dropped. Nothing is the only sign of failure.
            PrecioPoliticaCosto_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data on success, or an error DataSet on any failure.
    ''' </summary>
    Public Function PrecioPoliticaCosto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaCosto
        PrecioPoliticaCosto_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCosto(_Transaccion.Conexion)
                ' The caller's filter passes through as given.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaCosto_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaCosto_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaCosto_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaCosto_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaCosto_List.
    ''' </summary>
    Public Function PrecioPoliticaCosto_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaCosto
        PrecioPoliticaCosto_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCosto(_Transaccion.Conexion)
                ' Returns the same rows as PrecioPoliticaCosto_List for the same pParam.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaCosto_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaCosto_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaCosto_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaCosto_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Articulo Excepcion"
    ''' <summary>
    ''' Inserts one record per row. Each row needs Emp_Id, Politica_id and Articulo_Id, and an empty
    ''' table returns "".
    ''' </summary>
    Public Function PrecioPoliticaArticuloExcepcion_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaArticuloExcepcion
        ' One record is reused for every row of the first table.
        Dim vReg As New TRegPrecioPoliticaArticuloExcepcion
        Dim vRow As DataRow
        PrecioPoliticaArticuloExcepcion_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table instance serves the whole loop.
                vTablaPadre = New TPrecioPoliticaArticuloExcepcion(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    vReg.Emp_Id = vRow("Emp_Id")
                    vReg.Politica_Id = vRow("Politica_id")
                    ' The row must hold an Articulo_Id column. If it is missing, the indexer
                    ' throws and the Catch returns that message.
                    vReg.Articulo_Id = vRow("Articulo_Id")

                    ' Col takes the current row's values just before Insert runs.
                    vTablaPadre.Col = vReg

                    ' A failed row does not stop the loop. The result holds only the last
                    ' failure's message.
                    If vTablaPadre.Insert = False Then
                        PrecioPoliticaArticuloExcepcion_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaArticuloExcepcion_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Rows inserted before an exception stay inserted. Only this message reports the stop.
            PrecioPoliticaArticuloExcepcion_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioPoliticaArticuloExcepcion_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaArticuloExcepcion) As String
        Dim vTablaPrecio As TPrecioPoliticaArticuloExcepcion
        PrecioPoliticaArticuloExcepcion_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticuloExcepcion(_Transaccion.Conexion)
                ' The caller's record replaces Col. Its key values are all Modify has to work
                ' with.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaArticuloExcepcion_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaArticuloExcepcion_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaArticuloExcepcion_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPoliticaArticuloExcepcion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        Dim vTablaPrecio As TPrecioPoliticaArticuloExcepcion
        PrecioPoliticaArticuloExcepcion_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticuloExcepcion(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' Only company and policy are set, and Remove runs with those two on Col.
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                If vTablaPrecio.Remove = False Then
                    PrecioPoliticaArticuloExcepcion_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaArticuloExcepcion_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Exceptions come back as text, in the same form as MSG_Error.
            PrecioPoliticaArticuloExcepcion_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key is Emp_Id and Politica_Id. The result is Nothing on a failed connection
    ''' check, no match or an exception.
    ''' </summary>
    Public Function PrecioPoliticaArticuloExcepcion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As TRegPrecioPoliticaArticuloExcepcion
        Dim vTablaPrecio As TPrecioPoliticaArticuloExcepcion
        PrecioPoliticaArticuloExcepcion_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticuloExcepcion(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' ListKey sees company and policy only. On True it returns the filled Col.
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaArticuloExcepcion_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            PrecioPoliticaArticuloExcepcion_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioPoliticaArticuloExcepcion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaArticuloExcepcion
        PrecioPoliticaArticuloExcepcion_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticuloExcepcion(_Transaccion.Conexion)
                ' Filtering is left entirely to pParam.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaArticuloExcepcion_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaArticuloExcepcion_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaArticuloExcepcion_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaArticuloExcepcion_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaArticuloExcepcion_List.
    ''' </summary>
    Public Function PrecioPoliticaArticuloExcepcion_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaArticuloExcepcion
        PrecioPoliticaArticuloExcepcion_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaArticuloExcepcion(_Transaccion.Conexion)
                ' This is the same call as in PrecioPoliticaArticuloExcepcion_List, with the same
                ' result for the same filter.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaArticuloExcepcion_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaArticuloExcepcion_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaArticuloExcepcion_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaArticuloExcepcion_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Sucursal"
    ''' <summary>
    ''' Inserts one record per row. Each row needs Emp_Id, Politica_id and Suc_id, and an empty
    ''' table returns "".
    ''' </summary>
    Public Function PrecioPoliticaSucursal_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaSucursal
        ' One record is reused for every row.
        Dim vReg As New TRegPrecioPoliticaSucursal
        Dim vRow As DataRow
        PrecioPoliticaSucursal_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' This one instance runs Insert for every row.
                vTablaPadre = New TPrecioPoliticaSucursal(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    vReg.Emp_Id = vRow("Emp_Id")
                    vReg.Politica_Id = vRow("Politica_id")
                    ' The row's Suc_id fills Suc_Id. The name lookup ignores case, so the
                    ' difference in capitals is harmless.
                    vReg.Suc_Id = vRow("Suc_id")

                    ' Col takes the current row's values before each Insert.
                    vTablaPadre.Col = vReg

                    ' Failures do not stop the loop. Only the last failed row's message is
                    ' returned.
                    If vTablaPadre.Insert = False Then
                        PrecioPoliticaSucursal_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaSucursal_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' A missing Suc_id column throws on the first row, before anything is inserted.
            PrecioPoliticaSucursal_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioPoliticaSucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaSucursal) As String
        Dim vTablaPrecio As TPrecioPoliticaSucursal
        PrecioPoliticaSucursal_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaSucursal(_Transaccion.Conexion)
                ' The branch id travels inside pDatos. No separate key is passed.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaSucursal_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaSucursal_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaSucursal_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPoliticaSucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        Dim vTablaPrecio As TPrecioPoliticaSucursal
        PrecioPoliticaSucursal_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaSucursal(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' Company and policy are the only key parts set. The branch id is not placed on
                ' Col before Remove.
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                If vTablaPrecio.Remove = False Then
                    PrecioPoliticaSucursal_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaSucursal_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception's message becomes the result.
            PrecioPoliticaSucursal_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key is Emp_Id and Politica_Id. The result is Nothing on a failed connection
    ''' check, no match or an exception.
    ''' </summary>
    Public Function PrecioPoliticaSucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As TRegPrecioPoliticaSucursal
        Dim vTablaPrecio As TPrecioPoliticaSucursal
        PrecioPoliticaSucursal_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaSucursal(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' ListKey works from company and policy. On True it returns the filled Col.
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaSucursal_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            PrecioPoliticaSucursal_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioPoliticaSucursal_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaSucursal
        PrecioPoliticaSucursal_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaSucursal(_Transaccion.Conexion)
                ' pParam is passed through with nothing added.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaSucursal_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaSucursal_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaSucursal_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaSucursal_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaSucursal_List.
    ''' </summary>
    Public Function PrecioPoliticaSucursal_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaSucursal
        PrecioPoliticaSucursal_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaSucursal(_Transaccion.Conexion)
                ' This is the same call as PrecioPoliticaSucursal_List, with the same rows for the
                ' same filter.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaSucursal_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaSucursal_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaSucursal_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaSucursal_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Tipo Articulo"
    ''' <summary>
    ''' Inserts one record per row. Each row needs Emp_Id, Politica_id and Tipo_Articulo_id, and an
    ''' empty table returns "".
    ''' </summary>
    Public Function PrecioPoliticaTipoArticulo_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaTipoArticulo
        ' One record is reused for every row.
        Dim vReg As New TRegPrecioPoliticaTipoArticulo
        Dim vRow As DataRow
        PrecioPoliticaTipoArticulo_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table instance handles all rows.
                vTablaPadre = New TPrecioPoliticaTipoArticulo(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    vReg.Emp_Id = vRow("Emp_Id")
                    vReg.Politica_Id = vRow("Politica_id")
                    ' The row's Tipo_Articulo_id fills Tipo_Articulo_Id. The name lookup ignores
                    ' case.
                    vReg.Tipo_Articulo_Id = vRow("Tipo_Articulo_id")
                    vTablaPadre.Col = vReg

                    ' Failures do not stop the loop. Only the last failed row's message is
                    ' returned.
                    If vTablaPadre.Insert = False Then
                        PrecioPoliticaTipoArticulo_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaTipoArticulo_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Rows inserted before an exception remain inserted. The message is the only report.
            PrecioPoliticaTipoArticulo_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioPoliticaTipoArticulo_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaTipoArticulo) As String
        Dim vTablaPrecio As TPrecioPoliticaTipoArticulo
        PrecioPoliticaTipoArticulo_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaTipoArticulo(_Transaccion.Conexion)
                ' The article type id rides inside pDatos. Modify gets the whole record.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaTipoArticulo_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaTipoArticulo_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaTipoArticulo_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPoliticaTipoArticulo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        Dim vTablaPrecio As TPrecioPoliticaTipoArticulo
        PrecioPoliticaTipoArticulo_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaTipoArticulo(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' A False result from Remove returns MSG_Error. A True result returns "".
                If vTablaPrecio.Remove = False Then
                    PrecioPoliticaTipoArticulo_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaTipoArticulo_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaTipoArticulo_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up by Emp_Id and Politica_Id and returns the filled Col. A failed connection, a False
    ''' ListKey or an exception all return Nothing.
    ''' </summary>
    Public Function PrecioPoliticaTipoArticulo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As TRegPrecioPoliticaTipoArticulo
        Dim vTablaPrecio As TPrecioPoliticaTipoArticulo
        PrecioPoliticaTipoArticulo_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaTipoArticulo(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' Only company and policy are on Col when ListKey runs.
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaTipoArticulo_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            PrecioPoliticaTipoArticulo_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioPoliticaTipoArticulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaTipoArticulo
        PrecioPoliticaTipoArticulo_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaTipoArticulo(_Transaccion.Conexion)
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaTipoArticulo_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaTipoArticulo_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaTipoArticulo_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaTipoArticulo_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaTipoArticulo_List.
    ''' </summary>
    Public Function PrecioPoliticaTipoArticulo_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaTipoArticulo
        PrecioPoliticaTipoArticulo_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaTipoArticulo(_Transaccion.Conexion)
                ' This is the same filter call as the plain list for this table.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaTipoArticulo_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaTipoArticulo_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaTipoArticulo_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaTipoArticulo_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Zona"
    ''' <summary>
    ''' Inserts one record per row. Each row needs Emp_Id, Politica_id and Zona_id, and an empty
    ''' table returns "".
    ''' </summary>
    Public Function PrecioPoliticaZona_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaZona
        ' One record is reused for every row.
        Dim vReg As New TRegPrecioPoliticaZona
        Dim vRow As DataRow
        PrecioPoliticaZona_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table instance runs every Insert.
                vTablaPadre = New TPrecioPoliticaZona(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    vReg.Emp_Id = vRow("Emp_Id")
                    vReg.Politica_Id = vRow("Politica_id")
                    ' The row's Zona_id fills Zona_Id, and the name match ignores case.
                    vReg.Zona_Id = vRow("Zona_id")
                    vTablaPadre.Col = vReg

                    ' Failures do not stop the loop. Only the last failed row's message is
                    ' returned.
                    If vTablaPadre.Insert = False Then
                        PrecioPoliticaZona_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaZona_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' A missing column or a DBNull stops the loop at that row. Earlier rows stay inserted.
            PrecioPoliticaZona_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioPoliticaZona_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaZona) As String
        Dim vTablaPrecio As TPrecioPoliticaZona
        PrecioPoliticaZona_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaZona(_Transaccion.Conexion)
                ' The zone id and both key parts come from pDatos, since no separate key arguments
                ' exist.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaZona_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaZona_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaZona_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPoliticaZona_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        Dim vTablaPrecio As TPrecioPoliticaZona
        PrecioPoliticaZona_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaZona(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' A False result returns MSG_Error. A True result leaves "".
                If vTablaPrecio.Remove = False Then
                    PrecioPoliticaZona_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaZona_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaZona_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up by Emp_Id and Politica_Id and returns the filled Col. A failed connection, a False
    ''' ListKey or an exception all return Nothing.
    ''' </summary>
    Public Function PrecioPoliticaZona_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As TRegPrecioPoliticaZona
        Dim vTablaPrecio As TPrecioPoliticaZona
        PrecioPoliticaZona_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaZona(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' ListKey works from the two fields set above.
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaZona_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            PrecioPoliticaZona_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioPoliticaZona_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaZona
        PrecioPoliticaZona_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaZona(_Transaccion.Conexion)
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaZona_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaZona_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaZona_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaZona_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaZona_List.
    ''' </summary>
    Public Function PrecioPoliticaZona_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaZona
        PrecioPoliticaZona_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaZona(_Transaccion.Conexion)
                ' Rows match PrecioPoliticaZona_List for the same pParam.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaZona_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaZona_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaZona_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaZona_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Parametro Costo"
    ''' <summary>
    ''' Rows must carry columns "Empresa" and "ID", not Emp_Id and DefDesc_Id. The row column names
    ''' differ from the record fields they fill.
    ''' </summary>
    Public Function PrecioParametroCosto_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioParametroCosto
        ' One record is reused across rows.
        Dim vReg As New TRegPrecioParametroCosto
        Dim vRow As DataRow
        PrecioParametroCosto_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table instance serves the whole loop.
                vTablaPadre = New TPrecioParametroCosto(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    ' "Empresa" feeds Emp_Id and "ID" feeds DefDesc_Id. Renaming either column in
                    ' the caller's table raises an exception on the first row.
                    vReg.Emp_Id = vRow("Empresa")
                    ' With a row holding Empresa 3 and ID 14, the record gets Emp_Id 3 and
                    ' DefDesc_Id 14.
                    vReg.DefDesc_Id = vRow("ID")
                    vTablaPadre.Col = vReg
                    ' A failure here does not stop the loop. With rows 1 and 2 both failing, the
                    ' result is row 2's MSG_Error.
                    If vTablaPadre.Insert = False Then
                        PrecioParametroCosto_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioParametroCosto_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' If the "Empresa" or "ID" column is missing, this message is what returns.
            PrecioParametroCosto_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioParametroCosto_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioParametroCosto) As String
        Dim vTablaPrecio As TPrecioParametroCosto
        PrecioParametroCosto_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroCosto(_Transaccion.Conexion)
                ' The record's DefDesc_Id travels inside pDatos.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioParametroCosto_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioParametroCosto_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioParametroCosto_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives only Emp_Id on Col.
    ''' </summary>
    Public Function PrecioParametroCosto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer) As String
        Dim vTablaPrecio As TPrecioParametroCosto
        PrecioParametroCosto_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroCosto(_Transaccion.Conexion)
                ' Only the company is set. DefDesc_Id on Col keeps its constructed value when
                ' Remove runs.
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' A False result returns MSG_Error. A True result returns "".
                If vTablaPrecio.Remove = False Then
                    PrecioParametroCosto_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioParametroCosto_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioParametroCosto_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key is Emp_Id and DefDesc_Id, and the result is Nothing when the lookup does not
    ''' succeed.
    ''' </summary>
    Public Function PrecioParametroCosto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDefDesc_Id As Integer) As TRegPrecioParametroCosto
        Dim vTablaPrecio As TPrecioParametroCosto
        PrecioParametroCosto_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroCosto(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.DefDesc_Id = pDefDesc_Id
                ' ListKey sees both Emp_Id and DefDesc_Id, set just above.
                If vTablaPrecio.ListKey Then
                    PrecioParametroCosto_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' The exception message is dropped, and Nothing is returned.
            PrecioParametroCosto_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioParametroCosto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioParametroCosto
        PrecioParametroCosto_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroCosto(_Transaccion.Conexion)
                ' pParam carries the full filter.
                If vTablaPrecio.List(pParam) Then
                    PrecioParametroCosto_List = vTablaPrecio.Data
                Else
                    PrecioParametroCosto_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioParametroCosto_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioParametroCosto_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Parametro Proveedor"
    ''' <summary>
    ''' Rows must carry columns "Empresa" and "ID". "ID" fills Prov_Id.
    ''' </summary>
    Public Function PrecioParametroProveedor_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioParametroProveedor
        ' One record is reused across rows.
        Dim vReg As New TRegPrecioParametroProveedor
        Dim vRow As DataRow
        PrecioParametroProveedor_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One instance runs Insert for every row.
                vTablaPadre = New TPrecioParametroProveedor(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    ' As in PrecioParametroCosto_Insert, the caller's column names are mapped
                    ' here, not matched to the field names.
                    vReg.Emp_Id = vRow("Empresa")
                    ' With a row holding Empresa 3 and ID 27, the record gets Emp_Id 3 and Prov_Id
                    ' 27.
                    vReg.Prov_Id = vRow("ID")
                    vTablaPadre.Col = vReg
                    ' A failure keeps looping. Only the last failed row's message is returned.
                    If vTablaPadre.Insert = False Then
                        PrecioParametroProveedor_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioParametroProveedor_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' A missing "Empresa" or "ID" column ends here with the indexer's message.
            PrecioParametroProveedor_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioParametroProveedor_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioParametroProveedor) As String
        Dim vTablaPrecio As TPrecioParametroProveedor
        PrecioParametroProveedor_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroProveedor(_Transaccion.Conexion)
                ' Prov_Id travels inside the record, with no separate argument.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioParametroProveedor_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioParametroProveedor_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioParametroProveedor_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives only Emp_Id on Col.
    ''' </summary>
    Public Function PrecioParametroProveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer) As String
        Dim vTablaPrecio As TPrecioParametroProveedor
        PrecioParametroProveedor_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroProveedor(_Transaccion.Conexion)
                ' Only Emp_Id is set. Prov_Id on Col keeps its constructed value when Remove runs.
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                If vTablaPrecio.Remove = False Then
                    PrecioParametroProveedor_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioParametroProveedor_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioParametroProveedor_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key is Emp_Id and Prov_Id, and the result is Nothing when the lookup does not
    ''' succeed.
    ''' </summary>
    Public Function PrecioParametroProveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pProv_id As Integer) As TRegPrecioParametroProveedor
        Dim vTablaPrecio As TPrecioParametroProveedor
        PrecioParametroProveedor_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroProveedor(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' The supplier id completes the key. ListKey runs once both parts are set.
                vTablaPrecio.Col.Prov_Id = pProv_id
                If vTablaPrecio.ListKey Then
                    PrecioParametroProveedor_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' Exception details are lost, and Nothing is returned.
            PrecioParametroProveedor_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioParametroProveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioParametroProveedor
        PrecioParametroProveedor_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioParametroProveedor(_Transaccion.Conexion)
                If vTablaPrecio.List(pParam) Then
                    PrecioParametroProveedor_List = vTablaPrecio.Data
                Else
                    PrecioParametroProveedor_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioParametroProveedor_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioParametroProveedor_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Politica Casa"
    ''' <summary>
    ''' Inserts one record per row. Each row needs Emp_Id, Politica_id and Casa_id, and an empty
    ''' table returns "".
    ''' </summary>
    Public Function PrecioPoliticaCasa_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        'recibe registro padre
        Dim vTablaPadre As TPrecioPoliticaCasa
        ' One record is reused for every row.
        Dim vReg As New TRegPrecioPoliticaCasa
        Dim vRow As DataRow
        PrecioPoliticaCasa_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                ' One table instance serves every Insert in the loop.
                vTablaPadre = New TPrecioPoliticaCasa(_Transaccion.Conexion)

                'inserta registro padre
                For Each vRow In pDatos.Tables(0).Rows
                    vReg.Emp_Id = vRow("Emp_Id")
                    vReg.Politica_Id = vRow("Politica_id")
                    ' The row's Casa_id fills Casa_Id, and the name lookup ignores case.
                    vReg.Casa_Id = vRow("Casa_id")

                    vTablaPadre.Col = vReg

                    ' Failures do not stop the loop. Only the last failed row's message is
                    ' returned.
                    If vTablaPadre.Insert = False Then
                        PrecioPoliticaCasa_Insert = vTablaPadre.MSG_Error
                    End If
                Next
            Else
                PrecioPoliticaCasa_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Rows inserted before an exception stay inserted. The message reports where the loop
            ' stopped only through its text.
            PrecioPoliticaCasa_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioPoliticaCasa_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioPoliticaCasa) As String
        Dim vTablaPrecio As TPrecioPoliticaCasa
        PrecioPoliticaCasa_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCasa(_Transaccion.Conexion)
                ' The house id travels inside pDatos, with no separate key.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioPoliticaCasa_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaCasa_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaCasa_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Politica_Id on Col.
    ''' </summary>
    Public Function PrecioPoliticaCasa_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As String
        Dim vTablaPrecio As TPrecioPoliticaCasa
        PrecioPoliticaCasa_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCasa(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' A False result returns MSG_Error. A True result returns "".
                If vTablaPrecio.Remove = False Then
                    PrecioPoliticaCasa_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioPoliticaCasa_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioPoliticaCasa_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up by Emp_Id and Politica_Id and returns the filled Col. A failed connection, a False
    ''' ListKey or an exception all return Nothing.
    ''' </summary>
    Public Function PrecioPoliticaCasa_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pPolitica_Id As Integer) As TRegPrecioPoliticaCasa
        Dim vTablaPrecio As TPrecioPoliticaCasa
        PrecioPoliticaCasa_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCasa(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Politica_Id = pPolitica_Id
                ' Only company and policy are on Col when ListKey runs.
                If vTablaPrecio.ListKey Then
                    PrecioPoliticaCasa_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            PrecioPoliticaCasa_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function PrecioPoliticaCasa_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaCasa
        PrecioPoliticaCasa_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCasa(_Transaccion.Conexion)
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaCasa_List = vTablaPrecio.Data
                Else
                    PrecioPoliticaCasa_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaCasa_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaCasa_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as PrecioPoliticaCasa_List.
    ''' </summary>
    Public Function PrecioPoliticaCasa_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioPoliticaCasa
        PrecioPoliticaCasa_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioPoliticaCasa(_Transaccion.Conexion)
                ' This is the same call with the same filter as PrecioPoliticaCasa_List.
                If vTablaPrecio.List(pParam) Then
                    PrecioPoliticaCasa_ListXEmpresa = vTablaPrecio.Data
                Else
                    PrecioPoliticaCasa_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioPoliticaCasa_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            PrecioPoliticaCasa_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Articulo Por Sucursal"
    ''' <summary>
    ''' In this region, Insert, Update and Estado report a failed connection as "Conexion invalid!". Delete,
    ''' List, Listar and Consultar report it as "Conexión inválida". Callers that match on the text
    ''' must accept both.
    ''' </summary>
    Public Function PAXS_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloXSucursal) As String
        ' Built only on a valid connection, for one Insert.
        Dim vTablaPrecio As TPrecioArticuloXSucursal

        PAXS_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' The caller's record becomes Col whole. Company, article and branch all come from
                ' pDatos.
                vTablaPrecio.Col = pDatos
                ' A False result returns MSG_Error. Otherwise "" stands, and no id is reported.
                If vTablaPrecio.Insert = False Then
                    PAXS_Insert = vTablaPrecio.MSG_Error
                End If
            Else
                PAXS_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PAXS_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PAXS_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloXSucursal) As String
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAXS_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' The three key parts ride inside the record. No separate key arguments exist.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PAXS_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PAXS_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PAXS_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The key has three parts: company, article id as a String, and branch. All three are set
    ''' before Remove.
    ''' </summary>
    Public Function PAXS_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSuc_Id As Integer) As String
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAXS_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' The article id is a String, unlike the Integer article ids in the import and
                ' excess-cost regions.
                vTablaPrecio.Col.Articulo_Id = pArticulo_Id
                vTablaPrecio.Col.Suc_Id = pSuc_Id
                ' A False result returns MSG_Error. A True result leaves "".
                If vTablaPrecio.Remove = False Then
                    PAXS_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                ' This message differs from the "Conexion invalid!" text used by most other
                ' methods in this class.
                PAXS_Delete = "Conexión inválida"
            End If
        Catch vEx As Exception
            PAXS_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same three-part key as PAXS_Delete. The result is Nothing on a failed connection
    ''' check, no match or an exception.
    ''' </summary>
    Public Function PAXS_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pSuc_Id As Integer) As TRegPrecioArticuloXSucursal
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAXS_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Articulo_Id = pArticulo_Id
                vTablaPrecio.Col.Suc_Id = pSuc_Id
                ' ListKey sees company, article and branch. On True it returns the filled Col.
                If vTablaPrecio.ListKey Then
                    PAXS_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' Exception text is discarded, and Nothing is returned.
            PAXS_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data on success. Failures return an error DataSet, and a failed connection uses the
    ''' "Conexión inválida" text.
    ''' </summary>
    Public Function PAXS_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAXS_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' The filter comes from pParam unchanged.
                If vTablaPrecio.List(pParam) Then
                    PAXS_List = vTablaPrecio.Data
                Else
                    PAXS_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PAXS_List = GenereDSError("Conexión inválida")
            End If
        Catch vEx As Exception
            PAXS_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Listar returns the DataSet itself. pEstado and pPrecio pass through unchanged, so their
    ''' meaning rests with TPrecioArticuloXSucursal.
    ''' </summary>
    Public Function PAxS_Listar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSuc_Id As Integer, ByVal pPolitica_Id As Integer, ByVal pTipo_Articulo_Id As Integer, ByVal pEstado As String, ByVal pPrecio As Integer) As DataSet
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAxS_Listar = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' The arguments go in the order company, branch, policy, article type, status
                ' text, then the price value. The DataSet Listar returns becomes the result
                ' directly.
                PAxS_Listar = vTablaPrecio.Listar(pEmpresa, pSuc_Id, pPolitica_Id, pTipo_Articulo_Id, pEstado, pPrecio)
                ' IsNothing is the only failure test. Any non-Nothing DataSet from Listar is
                ' returned as-is.
                If IsNothing(PAxS_Listar) Then
                    PAxS_Listar = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PAxS_Listar = GenereDSError("Conexión inválida")
            End If
        Catch vEx As Exception
            ' Exceptions become an error DataSet, while a failed connection uses the accented
            ' text.
            PAxS_Listar = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as PAxS_Listar: Consultar's DataSet is returned directly, and Nothing becomes
    ''' an error DataSet from MSG_Error.
    ''' </summary>
    Public Function PAxS_Consultar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSuc_Id As Integer, ByVal pTipo_Articulo_Id As Integer, ByVal pArticulo_id As String) As DataSet
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAxS_Consultar = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' The arguments go in the order company, branch, article type, article id. The
                ' article id is the only String among them.
                PAxS_Consultar = vTablaPrecio.Consultar(pEmpresa, pSuc_Id, pTipo_Articulo_Id, pArticulo_id)
                If IsNothing(PAxS_Consultar) Then
                    PAxS_Consultar = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PAxS_Consultar = GenereDSError("Conexión inválida")
            End If
        Catch vEx As Exception
            ' An exception is wrapped like the other DataSet failures in this region.
            PAxS_Consultar = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Estado's string unchanged. When the connection check fails it returns
    ''' "Conexion invalid!".
    ''' </summary>
    Public Function PAxS_Estado(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal pPrecio As Integer, ByVal pEstado As String) As String
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        PAxS_Estado = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' Here pPrecio comes before pEstado, the reverse of their order in PAxS_Listar, so
                ' call sites must follow each method's own order.
                PAxS_Estado = vTablaPrecio.Estado(pEmpresa, pSuc_Id, pArticulo_Id, pPrecio, pEstado)
            Else
                PAxS_Estado = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' Exception text replaces Estado's string.
            PAxS_Estado = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The declared type is String but the branches assign Booleans, which Visual Basic turns into
    ''' the text "True" or "False". An exception instead yields its message. A failed connection
    ''' check yields "False" rather than a connection message, so callers must handle three kinds of
    ''' result: "True", "False" or free text.
    ''' </summary>
    Public Function PAxS_Autorizar(ByVal pConexion As String, pEmpresa As Integer, pSuc_Id As Integer, pArticulo_Id As String) As String
        ' No default is assigned before the Try. The success, False and Catch branches each assign
        ' a value, so every completed call returns one.
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        Try
            If ValidarConexion(pConexion) Then
                ' Created only after the connection check. Only its Autorizar Boolean is read.
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' Autorizar's Boolean is the whole answer: "True" when it reports success and
                ' "False" otherwise. No MSG_Error text reaches the caller from this method.
                If vTablaPrecio.Autorizar(pEmpresa, pSuc_Id, pArticulo_Id) Then
                    PAxS_Autorizar = True
                Else
                    PAxS_Autorizar = False
                End If

            Else
                PAxS_Autorizar = False
            End If
        Catch vEx As Exception
            ' A String result makes room for the message, which is why this branch can return free
            ' text beside "True" and "False".
            PAxS_Autorizar = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same result shape as PAxS_Autorizar. The text "True" or "False" comes from Rechazar, "False"
    ''' comes from a failed connection check, and an exception message comes from the Catch.
    ''' </summary>
    Public Function PAxS_Rechazar(ByVal pConexion As String, pEmpresa As Integer, pSuc_Id As Integer, pArticulo_Id As String) As String
        ' As in PAxS_Autorizar, no default is set. Each branch and the Catch assign the result.
        Dim vTablaPrecio As TPrecioArticuloXSucursal
        Try
            If ValidarConexion(pConexion) Then
                ' Created only after the connection check. Only the Boolean from Rechazar is used.
                vTablaPrecio = New TPrecioArticuloXSucursal(_Transaccion.Conexion)
                ' As in PAxS_Autorizar, Rechazar's failure text is not read here. The caller only
                ' learns "False".
                If vTablaPrecio.Rechazar(pEmpresa, pSuc_Id, pArticulo_Id) Then
                    PAxS_Rechazar = True
                Else
                    PAxS_Rechazar = False
                End If
            Else
                PAxS_Rechazar = False
            End If
        Catch vEx As Exception
            ' The exception message is the only free text this method can return.
            PAxS_Rechazar = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Articulo X Proveedor"
    ''' <summary>
    ''' Returns "" on success. Unlike the policy and formula inserts, no id is reported.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloXProveedor) As String
        ' Built per call for one Insert.
        Dim vTablaPrecio As TPrecioArticuloXProveedor
        PrecioArticuloXProveedor_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXProveedor(_Transaccion.Conexion)
                ' The whole record becomes Col, so the supplier and article come from pDatos.
                vTablaPrecio.Col = pDatos
                ' A False result returns MSG_Error. A True result leaves "".
                If vTablaPrecio.Insert = False Then
                    PrecioArticuloXProveedor_Insert = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloXProveedor_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioArticuloXProveedor_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioArticuloXProveedor) As String
        Dim vTablaPrecio As TPrecioArticuloXProveedor
        PrecioArticuloXProveedor_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXProveedor(_Transaccion.Conexion)
                ' No key arguments exist, so Modify works from the values inside pDatos.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    PrecioArticuloXProveedor_Update = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloXProveedor_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            PrecioArticuloXProveedor_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Remove receives Emp_Id and Articulo_Id. The failed-connection text here is "Conexión
    ''' inválida".
    ''' </summary>
    Public Function PrecioArticuloXProveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim vTablaPrecio As TPrecioArticuloXProveedor
        PrecioArticuloXProveedor_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXProveedor(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' Company and article are set. Prov_Id on Col keeps its constructed value when
                ' Remove runs.
                vTablaPrecio.Col.Articulo_Id = pArticulo_Id
                If vTablaPrecio.Remove = False Then
                    PrecioArticuloXProveedor_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                PrecioArticuloXProveedor_Delete = "Conexión inválida"
            End If
        Catch vEx As Exception
            PrecioArticuloXProveedor_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key adds Prov_Id to Emp_Id and Articulo_Id. The result is Nothing when the lookup
    ''' does not succeed.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pProv_Id As Integer) As TRegPrecioArticuloXProveedor
        Dim vTablaPrecio As TPrecioArticuloXProveedor
        PrecioArticuloXProveedor_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXProveedor(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Articulo_Id = pArticulo_Id
                ' The supplier id is the third key part and is set last, before ListKey.
                vTablaPrecio.Col.Prov_Id = pProv_Id
                If vTablaPrecio.ListKey Then
                    PrecioArticuloXProveedor_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' Exceptions are reduced to Nothing, like a missing row.
            PrecioArticuloXProveedor_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data on success, or an error DataSet. A failed connection uses the "Conexión
    ''' inválida" text.
    ''' </summary>
    Public Function PrecioArticuloXProveedor_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioArticuloXProveedor
        PrecioArticuloXProveedor_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioArticuloXProveedor(_Transaccion.Conexion)
                ' pParam carries the full filter.
                If vTablaPrecio.List(pParam) Then
                    PrecioArticuloXProveedor_List = vTablaPrecio.Data
                Else
                    PrecioArticuloXProveedor_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                PrecioArticuloXProveedor_List = GenereDSError("Conexión inválida")
            End If
        Catch vEx As Exception
            PrecioArticuloXProveedor_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Tipo de Formula"
    ''' <summary>
    ''' On success, returns "ID:" followed by Precio_Tipo_Formula_Id read from Col after Insert.
    ''' </summary>
    Public Function TipoFormula_Insert(ByVal pConexion As String, ByVal pDatos As TRegPrecioTipoFormula) As String
        ' Built per call. The id reported on success is read from its Col.
        Dim vTablaPrecio As TPrecioTipoFormula
        TipoFormula_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioTipoFormula(_Transaccion.Conexion)
                ' The record becomes Col, and Insert runs on it.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Insert = False Then
                    TipoFormula_Insert = vTablaPrecio.MSG_Error
                Else
                    ' For example, Precio_Tipo_Formula_Id 8 after Insert gives "ID:8". Stripping
                    ' the three-character prefix leaves "8".
                    TipoFormula_Insert = "ID:" & vTablaPrecio.Col.Precio_Tipo_Formula_Id
                End If
            Else
                TipoFormula_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            ' An exception while building the id text also lands here.
            TipoFormula_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message. No id is echoed back.
    ''' </summary>
    Public Function TipoFormula_Update(ByVal pConexion As String, ByVal pDatos As TRegPrecioTipoFormula) As String
        Dim vTablaPrecio As TPrecioTipoFormula
        TipoFormula_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioTipoFormula(_Transaccion.Conexion)
                ' The formula type id inside pDatos is all Modify has to identify the row, since
                ' no key argument is passed.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    TipoFormula_Update = vTablaPrecio.MSG_Error
                End If
            Else
                TipoFormula_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            TipoFormula_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Both Emp_Id and Precio_Tipo_Formula_Id are set on Col before Remove.
    ''' </summary>
    Public Function TipoFormula_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoFormula_Id As Integer) As String
        Dim vTablaPrecio As TPrecioTipoFormula
        TipoFormula_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioTipoFormula(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                ' pTipoFormula_Id goes into Precio_Tipo_Formula_Id. The parameter name and the
                ' field name differ.
                vTablaPrecio.Col.Precio_Tipo_Formula_Id = pTipoFormula_Id
                If vTablaPrecio.Remove = False Then
                    TipoFormula_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                TipoFormula_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            TipoFormula_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key is Emp_Id and the formula type id, and the result is Nothing when the lookup
    ''' does not succeed.
    ''' </summary>
    Public Function TipoFormula_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoFormula_Id As Integer) As TRegPrecioTipoFormula
        Dim vTablaPrecio As TPrecioTipoFormula
        TipoFormula_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioTipoFormula(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.Precio_Tipo_Formula_Id = pTipoFormula_Id
                ' ListKey works from both fields set above. On True it returns the filled Col.
                If vTablaPrecio.ListKey Then
                    TipoFormula_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' The exception is swallowed, and Nothing is returned.
            TipoFormula_ListKey = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function TipoFormula_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioTipoFormula
        TipoFormula_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioTipoFormula(_Transaccion.Conexion)
                If vTablaPrecio.List(pParam) Then
                    TipoFormula_List = vTablaPrecio.Data
                Else
                    TipoFormula_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                TipoFormula_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            TipoFormula_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as TipoFormula_List.
    ''' </summary>
    Public Function TipoFormula_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TPrecioTipoFormula
        TipoFormula_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TPrecioTipoFormula(_Transaccion.Conexion)
                ' This is the same call as TipoFormula_List, with the same rows for the same
                ' filter.
                If vTablaPrecio.List(pParam) Then
                    TipoFormula_ListXEmpresa = vTablaPrecio.Data
                Else
                    TipoFormula_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                TipoFormula_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            TipoFormula_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Precio Tipo Redondeo"
    ''' <summary>
    ''' On success, returns "ID:" followed by TipoRedondeo_Id read from Col after Insert. Example:
    ''' TipoRedondeo_Id = 3 gives "ID:3".
    ''' </summary>
    Public Function TipoRedondeo_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoRedondeo) As String
        ' Built per call. TipoRedondeo_Id is read from its Col on success.
        Dim vTablaPrecio As TTipoRedondeo
        TipoRedondeo_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                ' The caller's record becomes Col before Insert.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Insert = False Then
                    TipoRedondeo_Insert = vTablaPrecio.MSG_Error
                Else
                    ' The id is read after Insert, so the text reports Col's value at that point.
                    TipoRedondeo_Insert = "ID:" & vTablaPrecio.Col.TipoRedondeo_Id
                End If
            Else
                TipoRedondeo_Insert = "Conexion invalid!"
            End If
        Catch vEx As Exception
            TipoRedondeo_Insert = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns "" when Modify succeeds. Otherwise it returns MSG_Error, "Conexion invalid!" or an
    ''' exception message.
    ''' </summary>
    Public Function TipoRedondeo_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoRedondeo) As String
        Dim vTablaPrecio As TTipoRedondeo
        TipoRedondeo_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                ' The record's own Emp_Id and TipoRedondeo_Id are all Modify has, since no
                ' separate key arguments exist.
                vTablaPrecio.Col = pDatos
                If vTablaPrecio.Modify = False Then
                    TipoRedondeo_Update = vTablaPrecio.MSG_Error
                End If
            Else
                TipoRedondeo_Update = "Conexion invalid!"
            End If
        Catch vEx As Exception
            TipoRedondeo_Update = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Both Emp_Id and TipoRedondeo_Id are set on Col before Remove.
    ''' </summary>
    Public Function TipoRedondeo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoRedondeo_Id As Integer) As String
        Dim vTablaPrecio As TTipoRedondeo
        TipoRedondeo_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.TipoRedondeo_Id = pTipoRedondeo_Id
                ' A False result returns MSG_Error. A True result leaves "".
                If vTablaPrecio.Remove = False Then
                    TipoRedondeo_Delete = vTablaPrecio.MSG_Error
                End If
            Else
                TipoRedondeo_Delete = "Conexion invalid!"
            End If
        Catch vEx As Exception
            TipoRedondeo_Delete = vEx.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' The lookup key is Emp_Id and TipoRedondeo_Id, and the result is Nothing when the lookup does
    ''' not succeed.
    ''' </summary>
    Public Function TipoRedondeo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoRedondeo_Id As Integer) As TRegTipoRedondeo
        Dim vTablaPrecio As TTipoRedondeo
        TipoRedondeo_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                vTablaPrecio.Col.Emp_Id = pEmp_Id
                vTablaPrecio.Col.TipoRedondeo_Id = pTipoRedondeo_Id
                ' ListKey runs with company and rounding type set. On True it returns the filled
                ' Col.
                If vTablaPrecio.ListKey Then
                    TipoRedondeo_ListKey = vTablaPrecio.Col
                End If
            End If
        Catch vEx As Exception
            ' Exception details are dropped, and Nothing is returned.
            TipoRedondeo_ListKey = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns Data after List(pParam) succeeds. Otherwise it returns an error DataSet from
    ''' MSG_Error, the connection text or an exception message.
    ''' </summary>
    Public Function TipoRedondeo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TTipoRedondeo
        TipoRedondeo_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                If vTablaPrecio.List(pParam) Then
                    TipoRedondeo_List = vTablaPrecio.Data
                Else
                    TipoRedondeo_List = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                TipoRedondeo_List = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            TipoRedondeo_List = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Decimal from Comprobar for pValor under pTipo_Redondeo. It returns -1 when the
    ''' connection check fails or any exception occurs, so callers must test for -1 before treating
    ''' the result as an amount.
    ''' </summary>
    Public Function TipoRedondeo_Comprobar(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pTipo_Redondeo As Integer, ByVal pValor As Decimal) As Decimal
        ' No default is set before the Try. The success, failed-connection and Catch branches each
        ' assign, so every completed call returns a value.
        Dim vTablaPrecio As TTipoRedondeo
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                ' pValor stays a Decimal all the way to Comprobar, so no binary floating-point
                ' rounding enters before the call. For example, 19.99 arrives as exactly 19.99.
                TipoRedondeo_Comprobar = vTablaPrecio.Comprobar(pEmpresa, pTipo_Redondeo, pValor)
            Else
                ' A failed connection check returns -1 here rather than any message text.
                TipoRedondeo_Comprobar = -1
            End If
        Catch vEx As Exception
            ' The exception message is dropped here. -1 is the only trace of the failure.
            TipoRedondeo_Comprobar = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same List(pParam) call as TipoRedondeo_List.
    ''' </summary>
    Public Function TipoRedondeo_ListXEmpresa(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim vTablaPrecio As TTipoRedondeo
        TipoRedondeo_ListXEmpresa = Nothing
        Try
            If ValidarConexion(pConexion) Then
                vTablaPrecio = New TTipoRedondeo(_Transaccion.Conexion)
                ' This is the same call as TipoRedondeo_List, with the same rows for the same
                ' pParam.
                If vTablaPrecio.List(pParam) Then
                    TipoRedondeo_ListXEmpresa = vTablaPrecio.Data
                Else
                    TipoRedondeo_ListXEmpresa = GenereDSError(vTablaPrecio.MSG_Error)
                End If
            Else
                TipoRedondeo_ListXEmpresa = GenereDSError("Conexion invalid!")
            End If
        Catch vEx As Exception
            TipoRedondeo_ListXEmpresa = GenereDSError(vEx.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
End Class
