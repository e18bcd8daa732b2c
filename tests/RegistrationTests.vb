Imports System.IO
Imports Xunit

Public Class RegistrationTests

    <Fact>
    Public Sub FirstCheckStartsAnEncryptedTrial()
        ' LicenceGuid turns the first 16 characters into the 16 bytes a Guid needs, so each test's
        ' id is at least 16 ASCII characters and unique within them, keeping licence files and
        ' registry marks apart.
        Const id As String = "FirstCheckTrial01"
        Try
            Dim result = ProgramStart.Begin(id).Check()
            Assert.True(result.Item1)
            Assert.Equal("- Trial 14 Days Remaining", result.Item2)
            Dim licence = File.ReadAllText(ProgramStart.LicenceFile(id))
            ' The file holds markup, yet the application id is not readable in it.
            Assert.Contains("<imaxo", licence)
            Assert.DoesNotContain(ProgramStart.ApplicationId, licence)
        Finally
            ProgramStart.CleanUp(id)
        End Try
    End Sub

    <Fact>
    Public Sub LaterStartReadsTheTrialBack()
        Const id As String = "LaterStartTrial01"
        Try
            ProgramStart.Begin(id).Check()
            ' A second start in a new AppDomain must load the trial from disk; its caption then
            ' drops the word Trial.
            Dim result = ProgramStart.Begin(id).Check()
            Assert.Equal(Tuple.Create(True, "- 14 Days Remaining", 14), result)
        Finally
            ProgramStart.CleanUp(id)
        End Try
    End Sub

    <Fact>
    Public Sub RemovedLicenceFileExpiresTheTrial()
        Const id As String = "RemovedLicence001"
        Try
            ProgramStart.Begin(id).Check()
            ' With the file gone but the registry mark left, the next start treats the trial as
            ' expired.
            File.Delete(ProgramStart.LicenceFile(id))
            Dim result = ProgramStart.Begin(id).Check()
            Assert.False(result.Item1)
            Assert.Equal("- Trial Expired", result.Item2)
        Finally
            ProgramStart.CleanUp(id)
        End Try
    End Sub

    <Fact>
    Public Sub WrongSerialsAreRefused()
        Dim start = ProgramStart.Begin("WrongSerials00001")
        ' Both serials are refused on the same start, each leaving a non-empty ErrorMessage.
        For Each serial In {"1234-5678", "1000-2000-3000-4000-5000"}
            Dim result = start.SetKey(serial)
            Assert.False(result.Item1, serial)
            Assert.NotEmpty(result.Item2)
        Next
    End Sub

    <Fact>
    Public Sub LicenceBytesAreReadInsteadOfTheFile()
        Const id As String = "LicenceBytes00001"
        Try
            Dim first = ProgramStart.Begin(id)
            first.Check()
            ' GetBytes hands back the licence content, which Begin then passes to
            ' RegistrationSetup in place of reading the file.
            Dim bytes = first.GetBytes()
            Assert.Contains("<imaxo", Text.Encoding.Default.GetString(bytes))
            ' Without the file, the registry mark alone would expire the trial.
            File.Delete(ProgramStart.LicenceFile(id))
            Dim result = ProgramStart.Begin(id, bytes).Check()
            Assert.Equal(Tuple.Create(True, "- 14 Days Remaining", 14), result)
        Finally
            ProgramStart.CleanUp(id)
        End Try
    End Sub

End Class
