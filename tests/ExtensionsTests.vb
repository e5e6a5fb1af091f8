Imports System.ComponentModel
Imports System.IO
Imports Xunit

''' <summary>
''' An empty marker interface; the type-search tests expect a scan for it to return SpamFilter
''' alone, reached through MailFilterBase.
''' </summary>
Public Interface IMailFilter
End Interface

''' <summary>
''' Implements the interface but is MustInherit, and the expected results never list it, so abstract
''' types are left out of the search results.
''' </summary>
Public MustInherit Class MailFilterBase
    Implements IMailFilter
End Class

Public Class SpamFilter
    Inherits MailFilterBase
End Class

''' <summary>
''' The members carry a non-empty description, an empty one and none at all, so each way
''' GetEnumerationDescription picks its text is exercised.
''' </summary>
Public Enum MailFlag
    <Description("Read by user")> Seen = 1
    <Description("")> Flagged = 2
    Deleted = 4
End Enum

Public Class ExtensionsTests

    ''' <summary>
    ''' The folder that holds the compiled test assembly, so the type search scans the very DLL that
    ''' declares these types.
    ''' </summary>
    Private Shared ReadOnly TestFolder As String = Path.GetDirectoryName(GetType(ExtensionsTests).Assembly.Location)

    ''' <summary>
    ''' Joins full type names with commas so a whole result list can be checked with one assertion;
    ''' an empty list gives "".
    ''' </summary>
    Private Shared Function Names(ByVal oTypes As List(Of Type)) As String
        Return String.Join(",", oTypes.ConvertAll(Function(t) t.FullName).ToArray())
    End Function

    <Fact>
    Public Sub FindsClassesImplementingATypeInAFolder()
        Assert.Equal("PriraTo.Tests.SpamFilter", Names(FindImplementingTypes(GetType(IMailFilter), TestFolder)))
    End Sub

    <Fact>
    Public Sub SearchesTheTypeLocationAndEveryFolderOnce()
        ' A new folder with a unique name, so nothing in it comes from earlier runs.
        Dim oEmpty As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")))
        Try
            ' A file with a .dll name that holds no assembly; the search has to pass over it,
            ' since the next assertion expects an empty result and no exception.
            File.WriteAllText(Path.Combine(oEmpty.FullName, "broken.dll"), "not an assembly")
            Assert.Equal("", Names(FindImplementingTypes(GetType(IMailFilter), oEmpty)))
            ' With the third argument True, SpamFilter is found even though the scanned folder has
            ' no assemblies, so the searched type's own location is scanned as well.
            Assert.Equal("PriraTo.Tests.SpamFilter", Names(FindImplementingTypes(GetType(MailFilterBase), oEmpty, True)))
            ' The same folder listed twice; the expectation of a single name shows each folder, or
            ' each type found, is counted only once.
            Dim oFolders As New List(Of DirectoryInfo) From {New DirectoryInfo(TestFolder), New DirectoryInfo(TestFolder)}
            Assert.Equal("PriraTo.Tests.SpamFilter", Names(FindImplementingTypes(GetType(IMailFilter), oFolders)))
            ' A folder that does not exist raises DirectoryNotFoundException rather than giving an
            ' empty list.
            Assert.Throws(Of DirectoryNotFoundException)(Function() FindImplementingTypes(GetType(IMailFilter), Path.Combine(oEmpty.FullName, "missing")))
        Finally
            oEmpty.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub DescribesEnumValues()
        Assert.Equal("Read by user", GetEnumerationDescription(MailFlag.Seen))
        Assert.Equal("Flagged", GetEnumerationDescription(MailFlag.Flagged))
        Assert.Equal("Deleted", GetEnumerationDescription(MailFlag.Deleted))
        ' 3 equals no single declared member, so the text falls back to the number itself.
        Assert.Equal("3", GetEnumerationDescription(CType(3, MailFlag)))
        ' A plain Integer rather than an enum value is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() GetEnumerationDescription(3))
    End Sub

    <Fact>
    Public Sub ComparesByteArrays()
        Assert.True(ByteArraysMatch(New Byte() {1, 2}, New Byte() {1, 2}))
        Assert.False(ByteArraysMatch(New Byte() {1, 2}, New Byte() {1, 3}))
        Assert.False(ByteArraysMatch(New Byte() {1}, New Byte() {1, 2}))
        Assert.True(ByteArraysMatch(New Byte() {}, New Byte() {}))
        ' Two Nothing arrays are reported as not matching, while two empty arrays do match.
        Assert.False(ByteArraysMatch(Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub WritesNonEmptyEntriesToTheEventLog()
        Dim sStore As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' With Mono's local event log store, entries are written as files under this folder, one
        ' subfolder per log, so the test can count them.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & sStore)
        Try
            ' An empty message is expected to write nothing, which is why exactly one entry file
            ' is counted below.
            LogEvent("PriraTo", "")
            LogEvent("PriraTo", "hello from the tests")
            Dim sEntries() As String = Directory.GetFiles(Path.Combine(sStore, "Application"), "*.log")
            Assert.Equal(1, sEntries.Length)
            Assert.Contains("hello from the tests", File.ReadAllText(sEntries(0)))
        Finally
            ' Clearing the variable returns later code in the process to the default event log
            ' store.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            If Directory.Exists(sStore) Then Directory.Delete(sStore, True)
        End Try
    End Sub

End Class
