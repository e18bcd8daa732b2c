Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' One start of a program that uses LorrinixRegistration, in an AppDomain of its own, since the
''' registration keeps what it loaded for the rest of its AppDomain.
''' </summary>
Public Class ProgramStart
    Inherits MarshalByRefObject

    Public Const ApplicationId As String = "Lorrinix.Tests.Application"

    Public Shared Function Begin(ByVal licenceFileId As String, Optional ByVal licenceBytes As Byte() = Nothing) As ProgramStart
        Dim domain = AppDomain.CreateDomain(licenceFileId & Guid.NewGuid().ToString(), Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim start = CType(domain.CreateInstanceAndUnwrap(GetType(ProgramStart).Assembly.FullName, GetType(ProgramStart).FullName), ProgramStart)
        start.Setup(licenceFileId, licenceBytes)
        Return start
    End Function

    Public Sub Setup(ByVal licenceFileId As String, ByVal licenceBytes As Byte())
        LorrinixRegistration.Instance.RegistrationSetup("test token", "test passkey", ApplicationId, licenceFileId, licenceBytes)
    End Sub

    ''' <summary>ApplicationIsRegistered, then the Caption and DaysRemaining it leaves.</summary>
    Public Function Check() As Tuple(Of Boolean, String, Integer)
        Dim registered = LorrinixRegistration.Instance.ApplicationIsRegistered()
        Return Tuple.Create(registered, CStr(LorrinixRegistration.Instance.Caption), LorrinixRegistration.Instance.DaysRemaining)
    End Function

    Public Function SetKey(ByVal serial As String) As Tuple(Of Boolean, String)
        Return Tuple.Create(LorrinixRegistration.Instance.SetRegistrationKey(serial), LorrinixRegistration.Instance.ErrorMessage)
    End Function

    Public Function GetBytes() As Byte()
        Return LorrinixRegistration.Instance.GetBytes()
    End Function

    Public Shared Function LicenceGuid(ByVal licenceFileId As String) As String
        Return New Guid(Text.Encoding.UTF8.GetBytes(licenceFileId.Substring(0, 16))).ToString()
    End Function

    Public Shared Function LicenceFile(ByVal licenceFileId As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Lorrinix", LicenceGuid(licenceFileId) & ".lic")
    End Function

    ''' <summary>Removes the licence file and the registry mark that a test's starts wrote.</summary>
    Public Shared Sub CleanUp(ByVal licenceFileId As String)
        File.Delete(LicenceFile(licenceFileId))
        Registry.CurrentUser.DeleteSubKeyTree("Software\Lorrinix\{" & LicenceGuid(licenceFileId) & "}", False)
    End Sub

End Class
