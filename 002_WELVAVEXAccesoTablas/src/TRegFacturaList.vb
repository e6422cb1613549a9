' Holds a list of TRegFactura records together with an error message text, so one object can carry
' results and a failure description.
Imports System.Collections.Generic


Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaList

#Region "Variables Locales para las Propiedades"
    Private _msgError As String = ""
    Private _ListaDocumentos As List(Of TRegFactura)
#End Region

#Region "Propiedades"
    Public Property msgError() As String
        Get
            Return Me._msgError
        End Get
        Set(ByVal value As String)
            Me._msgError = value
        End Set
    End Property
    ''' <summary>
    ''' Only the reference is read-only; callers can still add, remove or clear items through the
    ''' returned list.
    ''' </summary>
    Public ReadOnly Property ListaDocumentos() As List(Of TRegFactura)
        Get
            Return Me._ListaDocumentos
        End Get
    End Property
#End Region

#Region "Funciones Generales"
    ''' <summary>
    ''' Appends pRegistro as given, including Nothing or a record already in the list. The list is
    ''' created first if it is Nothing.
    ''' </summary>
    Public Sub AgregarLista(ByVal pRegistro As TRegFactura)
        If IsNothing(Me._ListaDocumentos) Then
            Me._ListaDocumentos = New List(Of TRegFactura)
        End If

        Me._ListaDocumentos.Add(pRegistro)
    End Sub
#End Region

    Sub New()
        Me._ListaDocumentos = New List(Of TRegFactura)

    End Sub
End Class
End Namespace
