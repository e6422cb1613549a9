' Reads the version details of module 38 into TRegSegModuloDash records for a dashboard: name,
' major, minor, release and build numbers, versions-back count and assembly name.
' SegModulo_ListaDashboard queries Seg_Modulo alone, with no join and no distinct flag, and copies
' each row into a record using the aliases given in the select list. The result is an empty list
' when the query opens but returns no rows, Nothing when it fails to open, and Nothing with
' _MsgError set when an exception is raised.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TSegModuloDash
        Inherits TManagerTable 'hereda lo sguiente 


        Private _Cols As New TRegSegModuloDash

        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

        Protected Overrides Function GetNext_Identity() As Long

        End Function

        Public Overrides Function Insert() As Boolean

        End Function

        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        End Function

        Public Overrides Function ListKey() As Boolean

        End Function

        Public Overrides Function Modify() As Boolean

        End Function

        Protected Overrides Sub Record_Load()

        End Sub

        Public Overrides Function Remove() As Boolean

        End Function

        Public Function SegModulo_ListaDashboard() As List(Of TRegSegModuloDash)

            Try

                Dim qConsulta As New TQuery(_Transaccion.Conexion)

                Dim ListaSegModulo As New List(Of TRegSegModuloDash)

                ' Each alias set here is the key read back from DataRow in the mapping below, so
                ' renaming one means renaming both.
                qConsulta.Selected(New TField("A", "Modulo_Id", "Id"))
                qConsulta.Selected(New TField("A", "Modulo_Nombre", "Nombre"))
                qConsulta.Selected(New TField("A", "Modulo_Major", "Major"))
                qConsulta.Selected(New TField("A", "Modulo_Minor", "Minor"))
                qConsulta.Selected(New TField("A", "Modulo_Release", "Release"))
                qConsulta.Selected(New TField("A", "Modulo_Build", "Build"))
                qConsulta.Selected(New TField("A", "Modulo_Versiones_Atras", "VersionesAtras"))
                qConsulta.Selected(New TField("A", "Modulo_AssemblyName", "AssemblyName"))

                Call qConsulta.Where(New TField("A", "Modulo_Id"), OperadoresFiltros.Igual, New TValue(38))

                Call qConsulta.From(New TFrom("Seg_Modulo", "A", True))

                If qConsulta.Open Then

                    If qConsulta.RowCount > 0 Then

                        ' Unlike the other dashboard lists, no row filter is applied here, so
                        ' every returned row becomes a record. Values are assigned from Object
                        ' through late binding, so a value that cannot convert to its property's
                        ' type raises an exception, which is caught below.
                        ListaSegModulo = (From DataRow As Object In qConsulta.Data.Rows
                                          Select New TRegSegModuloDash With {
                             .Modulo_Id = DataRow("Id"),
                             .Nombre = DataRow("Nombre"),
                             .Major = DataRow("Major"),
                             .Minor = DataRow("Minor"),
                             .Release = DataRow("Release"),
                             .Build = DataRow("Build"),
                             .Versiones_Atras = DataRow("VersionesAtras"),
                             .AssemblyName = DataRow("AssemblyName")
                         }).ToList

                    End If

                Else
                    ListaSegModulo = Nothing
                End If

                Return ListaSegModulo

            Catch ex As Exception
                ' Save_Msg receives this instance with the message and source, and _MsgError keeps
                ' the message on the instance after Nothing is returned.
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message

                Return Nothing
            End Try

        End Function


    End Class
