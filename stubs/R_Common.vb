' Stand-in for the framework's R_Common: only the members that this module calls.
Imports System.Globalization
Imports System.Resources

Namespace R_Common

    <Serializable()>
    Public Class R_DTOBase
    End Class

    Public Enum eCRUDMode
        AddMode
        EditMode
    End Enum

    ''' <summary>One error: its key (a resource name or an exception's type) and its message.</summary>
    <Serializable()>
    Public Class R_Error
        Public Property ErrNo As String
        Public Property ErrDescp As String

        Public Sub New(pcErrNo As String, pcErrDescp As String)
            ErrNo = pcErrNo
            ErrDescp = pcErrDescp
        End Sub
    End Class

    ''' <summary>Collects errors and throws itself once, when any were collected.</summary>
    <Serializable()>
    Public Class R_Exception
        Inherits Exception

        Public ReadOnly Property ErrorList As New List(Of R_Error)

        ''' <summary>Takes over the errors of another R_Exception, so an empty one adds none.</summary>
        Public Sub Add(poException As Exception)
            If TypeOf poException Is R_Exception Then
                ErrorList.AddRange(CType(poException, R_Exception).ErrorList)
            Else
                ErrorList.Add(New R_Error(poException.GetType().Name, poException.Message))
            End If
        End Sub

        Public Sub Add(poError As R_Error)
            ErrorList.Add(poError)
        End Sub

        Public ReadOnly Property Haserror As Boolean
            Get
                Return ErrorList.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Join(Environment.NewLine, ErrorList.Select(Function(x) x.ErrNo & ": " & x.ErrDescp))
            End Get
        End Property

        Public Sub ThrowExceptionIfErrors()
            If Haserror Then
                Throw Me
            End If
        End Sub
    End Class

    Public Class R_Utility
        ''' <summary>
        ''' Reads the message of pcKey from the resources of poType's assembly, in the culture
        ''' pcCulture ("" for the neutral one), formatted with poArgs when they are given.
        ''' </summary>
        Public Shared Function R_GetError(poType As Type, pcKey As String, poArgs As Object(), pcCulture As String) As R_Error
            Dim lcMessage As String = Nothing
            For Each lcName In poType.Assembly.GetManifestResourceNames().Where(Function(x) x.EndsWith(".resources"))
                Dim loManager As New ResourceManager(lcName.Substring(0, lcName.Length - ".resources".Length), poType.Assembly)
                lcMessage = If(lcMessage, loManager.GetString(pcKey, CultureInfo.GetCultureInfo(pcCulture)))
            Next
            If poArgs IsNot Nothing Then
                lcMessage = String.Format(lcMessage, poArgs)
            End If
            Return New R_Error(pcKey, lcMessage)
        End Function
    End Class

End Namespace
