'------------------------------------------------------------------------------------------------------
'    In this code sn-p: Treat all Runtime Exceptions as warnings. There is no way to circumvent them
'                       So, what's the use of "catching" them?
'------------------------------------------------------------------------------------------------------

Imports System.IO
Imports System.Reflection

Public Module TypeExtensions_net2

    Private Const bDebug As Boolean = False

    Public Sub LogEvent(ByVal sSubject As String, ByVal sDescription As String)
        Try
            ' Empty descriptions and those of 30000 characters or more are dropped, which keeps
            ' entries under the event log's message size limit.
            If Not String.IsNullOrEmpty(sDescription) AndAlso sDescription.Length < 30000 Then
                System.Diagnostics.EventLog.WriteEntry(sSubject, sDescription)
            End If
        Catch ex As Exception
            ' Do nothing. Occurs if application has insufficient privileges.
        End Try

    End Sub

#Region " FindImplementingTypes (Several Methodes to Search for types in Assemblies derived from Base Types) "

    ''' <summary>
    ''' Searches for implementing types in all assemblies in the specified directories.
    ''' Before you call this member,
    ''' all required assemblies for the types in the source directory must be loaded.
    ''' This behaviour will be changed in the future.
    ''' </summary>
    ''' <param name="Base">Type to search for. This Type will not be in the list unless it is
    ''' a non-abstract class itself.
    ''' </param>
    ''' <param name="SourceDirectories">Search in all dlls for assemblies which contains classes that
    ''' inherit <paramref name="Base"/>.
    ''' </param>
    ''' <returns>a List of <see cref="Type"/></returns>
    ''' <remarks>Jetzt auch in Microsoft framework vorhanden: System.Type.GetInterfaces</remarks>
    ''' <example>
    ''' <code>
    ''' Dim Commands As List(Of Type) = FindImplementingTypes(typeof(olbbase.basics.boObjectCommand), New DirectoryInfo(boCfg.BinPath))
    ''' For Each c as Type In Commands
    '''     Commands.Add(Activator.CreateInstance(c)
    ''' Next
    ''' </code>
    ''' </example>
    Public Function FindImplementingTypes(ByVal Base As Type, ByVal SourceDirectories As List(Of DirectoryInfo)) As System.Collections.Generic.List(Of Type)

        Dim foundTypes As New Dictionary(Of System.Type, Object)

        Dim directory As DirectoryInfo
        Dim fi As FileInfo
        Dim lastCalledMethode As String
        Dim lastProcessedAssembly As String

        For Each directory In SourceDirectories
            ' Only DLLs directly in each folder are scanned, not subfolders. A missing folder
            ' throws here, outside the Try.
            For Each fi In directory.GetFiles("*.dll")
                lastCalledMethode = ""
                lastProcessedAssembly = ""
                Try
                    lastCalledMethode = "FindImplementingTypes (" & fi.FullName & ")"
                    ' A file that is not a managed assembly throws here and is skipped by the
                    ' general Catch.
                    Dim assembly As Assembly = System.Reflection.Assembly.LoadFrom(fi.FullName)

                    Dim LoadedTypes As Type()
                    ' If any type in the file cannot be resolved, GetTypes throws
                    ' ReflectionTypeLoadException and the whole file contributes no types.
                    LoadedTypes = assembly.GetTypes()
                    Dim t As Type
                    For Each t In LoadedTypes
                        ' IsAssignableFrom matches base classes and interfaces alike. Abstract
                        ' classes and interfaces themselves are left out.
                        If Base.IsAssignableFrom(t) And t.IsClass And Not t.IsAbstract Then foundTypes.Add(t, Nothing)
                    Next
                Catch ex As System.Reflection.ReflectionTypeLoadException
                    ' Occurs in "aspmg" when: dll in... is not deeper than bin ""

                Catch exg As Exception
                    ' Ist kein fehler, dass es immer vorkommt obwohl die Applikation richtig läuft.
                    ' Wahrscheinlich muss der Typ, der die Methoden aufruft, andere Dlls geladen haben.
                End Try
            Next
        Next

        '--------------------------------------------------------------------------------------------------------
        ' In .Net 2.0 gibt es in der Collection kein RemoveDuplicate Funktion
        ' Es muss also eine ist per Code geben!
        '--------------------------------------------------------------------------------------------------------
        Dim uniqueTypes As New List(Of Type)
        ' Dictionary keys differ by Type identity, so the same class loaded from copies of a DLL
        ' in two folders appears twice. Matching on FullName keeps only the first one found.
        For Each ObjType As System.Type In foundTypes.Keys
            If Not TypeExistsInList(ObjType, uniqueTypes) Then
                uniqueTypes.Add(ObjType)
            End If
        Next

        Return uniqueTypes

    End Function

    Private Function TypeExistsInList(ByRef oNewType As Type, ByRef oList As List(Of Type)) As Boolean
        For Each thisType As Type In oList
            If oNewType.FullName = thisType.FullName Then Return True
        Next
        Return False
    End Function

    Public Function FindImplementingTypes(ByVal Base As Type, ByVal SourceDirectory As DirectoryInfo, Optional ByVal AlsoSearchTypeLocatino As Boolean = False) As System.Collections.Generic.List(Of Type)
        Dim idirs As New List(Of DirectoryInfo)
        idirs.Add(SourceDirectory)
        If AlsoSearchTypeLocatino Then
            ' Also scans the folder holding the assembly that defines Base, after SourceDirectory.
            idirs.Add(New DirectoryInfo(Path.GetDirectoryName(Base.Assembly.Location)))
        End If
        Return FindImplementingTypes(Base, idirs)
    End Function
    ''' <summary>
    ''' <see cref="FindImplementingTypes"/>
    ''' </summary>
    ''' <param name="Base">The base type.</param>
    ''' <param name="SourceDirectoryPath">The source directory path.</param>
    ''' <returns></returns>
    Public Function FindImplementingTypes(ByVal Base As Type, ByVal SourceDirectoryPath As String) As System.Collections.Generic.List(Of Type)
        Dim idirs As New List(Of DirectoryInfo)
        idirs.Add(New DirectoryInfo(SourceDirectoryPath))
        Return FindImplementingTypes(Base, idirs)
    End Function

#End Region


End Module
