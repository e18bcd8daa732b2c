' Defines a code access permission whose whole state is the all-or-nothing unrestricted flag, and
' an attribute that builds it. The attribute takes a SecurityAction and an optional Unrestricted
' property, and CreatePermission turns that property into a CustomPermission in the matching
' state. Copy, Intersect and IsSubsetOf compare instances only through the flag. ToXml and FromXml
' carry the flag in a SecurityElement attribute named Unrestricted.
Imports System.Security
Imports System.Security.Permissions

' The following class is a custom defined permission.
' It supports 7 methods and properties that are required 
' to implement an IUnrestrictedPermission.

' IPermission interface
' (Copy, FromXml, Intersect, IsSubsetOf, IsUnrestricted, ToXml)
<Serializable()> _
Friend NotInheritable Class CustomPermission
    Inherits CodeAccessPermission
    Implements IUnrestrictedPermission
    Private unrestricted As Boolean

    Public Sub New(ByVal state As PermissionState)
        ' Only PermissionState.Unrestricted sets the flag, and None leaves the permission
        ' restricted.
        If state = PermissionState.Unrestricted Then
            unrestricted = True
        Else
            unrestricted = False
        End If
    End Sub

    ' Implement IUnrestrictedPermission.IsUnrestricted.
    Public Overloads Function IsUnrestricted() As Boolean Implements IUnrestrictedPermission.IsUnrestricted

        Return unrestricted
    End Function

    ' Implement IPermission.Copy.
    Public Overrides Function Copy() As System.Security.IPermission
        Dim p As New CustomPermission(PermissionState.None)
        If IsUnrestricted() Then
            p.unrestricted = True
        Else
            p.unrestricted = False
        End If
        Return p
    End Function

    ' Implement IPermission.Intersect.
    Public Overrides Function Intersect(ByVal target As System.Security.IPermission) As System.Security.IPermission
        If target Is Nothing Then
            Return Nothing
        End If
        Dim targetPermission As CustomPermission
        Try
            ' A target that is not a CustomPermission makes CType throw, and that is rethrown as
            ' an ArgumentException naming this type.
            targetPermission = CType(target, CustomPermission)
        Catch ex As Exception
            Throw New ArgumentException(My.Resources.Argument_WrongType, Me.GetType().FullName)
        End Try
        ' The result is the narrower side. An unrestricted target gives a copy of this instance,
        ' and a restricted target is returned as the result.
        If targetPermission.unrestricted Then
            Return Copy()
        Else
            Return target
        End If
    End Function

    ' Implement IPermission.IsSubsetOf.
    Public Overrides Function IsSubsetOf(ByVal target As System.Security.IPermission) As Boolean
        ' A null target counts as empty, so only a restricted instance is its subset.
        If target Is Nothing Then
            Return Not unrestricted
        End If
        Dim targetPermission As CustomPermission
        Try
            targetPermission = CType(target, CustomPermission)
        Catch ex As Exception
            Throw New ArgumentException(My.Resources.Argument_WrongType, Me.GetType().FullName)

        End Try
        ' A restricted instance is a subset of any target; an unrestricted one only of an
        ' unrestricted target.
        If Not unrestricted OrElse targetPermission.unrestricted Then
            Return True
        Else
            Return False
        End If
    End Function

    ' Implement IPermission.FromXml.
    Public Overrides Sub FromXml(ByVal e As SecurityElement)
        If e Is Nothing Then
            Return
        End If
        ' A missing attribute leaves the flag as it was. A value that Boolean.TryParse rejects,
        ' such as "yes", sets it to False, while "True" or "true" sets it to True.
        Dim restricted As String = e.Attribute("Unrestricted")
        If restricted IsNot Nothing Then
            Boolean.TryParse(restricted, unrestricted)
        End If
    End Sub

    ' Implement IPermission.ToXml.
    Public Overrides Function ToXml() As SecurityElement
        Dim e As New SecurityElement("IPermission")
        Dim thisType As Type = Me.GetType()
        Dim tName As New Text.StringBuilder(thisType.Assembly.ToString())
        ' Double quotes in the assembly display name become single quotes, so the class attribute
        ' reads as the type's full name, a comma, and the assembly name.
        tName.Replace(""""c, "'"c)
        e.AddAttribute("class", thisType.FullName _
            & ", " & tName.ToString())
        e.AddAttribute("version", "1")
        ' The flag is written as "True" or "False", which FromXml parses back.
        e.AddAttribute("Unrestricted", unrestricted.ToString())
        Return e
    End Function
End Class

<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Struct, AllowMultiple:=False, Inherited:=True)> _
Friend NotInheritable Class CustomPermissionAttribute
    Inherits CodeAccessSecurityAttribute
    Private m_Unrestricted As Boolean

    Public Sub New(ByVal action As SecurityAction)
        MyBase.New(action)
    End Sub

    Public Overrides Function CreatePermission() As System.Security.IPermission
        ' Unrestricted defaults to False, so the attribute yields a restricted permission unless a
        ' usage sets Unrestricted:=True.
        If Me.Unrestricted Then
            Return New CustomPermission(PermissionState.Unrestricted)
        Else
            Return New CustomPermission(PermissionState.None)
        End If
    End Function

    Public Property Unrestricted() As Boolean
        Get
            Return m_Unrestricted
        End Get
        Set(ByVal Value As Boolean)
            m_Unrestricted = Value
        End Set
    End Property
End Class
