' Part of the directory stand-in (see Directory.vb): the access rules the code names. Each read of
' an object's security answers a new, empty set of rules; rules added to it are not written to the
' directory.
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Enum ActiveDirectoryRights
    GenericAll = 983551
End Enum

Public Enum ActiveDirectorySecurityInheritance
    None = 0
    All = 1
    Descendents = 2
    SelfAndChildren = 3
    Children = 4
End Enum

Public Class ActiveDirectoryAccessRule
    Public ReadOnly IdentityReference As IdentityReference
    Public ReadOnly ActiveDirectoryRights As ActiveDirectoryRights
    Public ReadOnly AccessControlType As AccessControlType

    Public Sub New(ByVal identity As IdentityReference, ByVal adRights As ActiveDirectoryRights, ByVal type As AccessControlType, ByVal inheritanceType As ActiveDirectorySecurityInheritance)
        IdentityReference = identity
        ActiveDirectoryRights = adRights
        AccessControlType = type
    End Sub
End Class

Public Class ActiveDirectorySecurity
    Public ReadOnly Rules As New List(Of ActiveDirectoryAccessRule)

    Public Sub AddAccessRule(ByVal rule As ActiveDirectoryAccessRule)
        Rules.Add(rule)
    End Sub

    Public Function RemoveAccessRule(ByVal rule As ActiveDirectoryAccessRule) As Boolean
        Return Rules.Remove(rule)
    End Function
End Class
