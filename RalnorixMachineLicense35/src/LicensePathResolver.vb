Imports System.IO
Imports System.ComponentModel.Design
Imports System.Text.RegularExpressions

''' <summary>
''' Finds the license file. It looks beside the assembly the designer resolves, then in an
''' explicit directory, then by Location and by CodeBase. On Windows 6 and later it then tries
''' mapped folders under shared application data, and finally the folder beside this library.
''' </summary>
Class LicensePathResolver

    ''' <summary>
    ''' At the Error level the Verbose traces below are not emitted unless the level is raised
    ''' in configuration.
    ''' </summary>
    Friend Shared LicenseTraceSource As New Diagnostics.TraceSource("LicensePaths", Diagnostics.SourceLevels.Error)

    ''' <summary>
    ''' Get the assembly path for the most recently called, applicaton code (Not this assembly or unknown)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 
    ''' </remarks>
    Friend Shared Function GetCallingAssembly() As Reflection.Assembly

        ' Frame 0 is this method and frame 1 is its caller, both in this assembly. The loop
        ' has no other exit, so it relies on some later frame belonging to another assembly.
        Dim count As Integer = 2 ' Get's the last application procedure call not in this assembly

        Dim thisAssemblyName As String = Reflection.Assembly.GetExecutingAssembly().GetName.Name
        Dim assemblyName As String

        Do
            Dim frame As New Diagnostics.StackFrame(count)
            assemblyName = frame.GetMethod.ReflectedType.Assembly.GetName().Name

            ' Assemblies are compared by simple name, so another assembly with this library's
            ' simple name would be skipped.
            If assemblyName <> thisAssemblyName Then
                Return frame.GetMethod.ReflectedType.Assembly
            End If

            count = count + 1
        Loop
    End Function

    ''' <summary>
    ''' Trace supplied message and exception
    ''' </summary>
    ''' <param name="message">Message associated with exception</param>
    ''' <param name="ex">Exception to trace</param>
    ''' <param name="level">Indication of importance of message</param>
    ''' <remarks></remarks>
    Friend Shared Sub TraceDiagnostic(ByVal message As String, ByVal ex As Exception, ByVal level As TraceLevel)
        LicenseTraceSource.TraceData(DiagnosticLogEntry.SeverityLevelToTraceEventType(level), 0, New DiagnosticLogEntry(message, ex))
    End Sub

    ''' <summary>
    ''' Attempt to determine active license path, even if default licensing provider not in use.
    ''' </summary>
    ''' <param name="licenseName"></param>
    ''' <param name="suppressDirectoryCreate">When true, a missing license directory is not created</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' We do this by checking evidence found in the callstack.
    ''' </remarks>
    Friend Shared Function GuessLicensePath(ByVal licenseName As String, Optional ByVal suppressDirectoryCreate As Boolean = False) As String
        Dim asm As Reflection.Assembly
        Dim result As String = Nothing

        Dim licenseFileFound As Boolean = False

        Try
            asm = Reflection.Assembly.GetExecutingAssembly
            If asm.Location <> "" AndAlso asm.Location.ToLower.IndexOf("temporary asp.net files") >= 0 Then
                TraceDiagnostic("Web application install", Nothing, TraceLevel.Verbose)
                result = GuessLicensePath(asm, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin"), licenseName, suppressDirectoryCreate, licenseFileFound)
            Else
                asm = GetCallingAssembly()
                result = GuessLicensePath(asm, Nothing, licenseName, suppressDirectoryCreate, licenseFileFound)
            End If

            TraceDiagnostic("GuessLicensePath returns " & result, Nothing, TraceLevel.Verbose)

            Return result
        Catch ex As Exception
            Return result
        End Try
    End Function

    Friend Shared Function GuessLicensePath(ByVal thisAsm As Reflection.Assembly, ByVal altdirectory As String, ByVal licenseName As String, ByVal suppressDirectoryCreate As Boolean, ByRef licenseFileFound As Boolean) As String

        Dim result As String = Nothing
        ' The slots hold the designer folder (0), the Location folder (1), the CodeBase folder
        ' (2) and the explicit directory (3). Mapped folders are searched in index order, and
        ' the highest filled slot chooses the fallback folder.
        Dim selectedEvidence(3) As String

        ' Set to False whenever the path returned has no existing file or nothing is returned
        ' at all.
        licenseFileFound = True

        If DlsProvider._activeContext IsNot Nothing Then
            'We're in a designer.

            TraceDiagnostic("DlsProvider context is true ", Nothing, TraceLevel.Verbose)

            Dim typeResolutionService As ITypeResolutionService = DirectCast(DlsProvider._activeContext.GetService(GetType(ITypeResolutionService)), ITypeResolutionService)
            If typeResolutionService IsNot Nothing Then
                result = typeResolutionService.GetPathOfAssembly(thisAsm.GetName)
                TraceDiagnostic("GetPathOfAssembly returns " & result, Nothing, TraceLevel.Verbose)

                If result <> "" Then
                    Dim assemblyUri As New Uri(result)
                    ' The DirectoryInfo wraps the assembly's file path, so Parent is the
                    ' folder holding the assembly.
                    Dim thispath As New IO.DirectoryInfo(assemblyUri.LocalPath)

                    Dim licenseFile As New IO.FileInfo(thispath.Parent.FullName & "\" & licenseName & ".dlsc")

                    selectedEvidence(0) = thispath.Parent.FullName
                    TraceDiagnostic("Parent path " & thispath.Parent.FullName, Nothing, TraceLevel.Verbose)

                    If IO.File.Exists(licenseFile.FullName) Then
                        Return licenseFile.FullName
                    End If

                    'Continue if we don't find it there - another trick might work.

                End If
            End If
        End If

        ' Ok, see if we've been provided an explicit directory.
        If altdirectory <> "" Then
            result = altdirectory & "\" & licenseName & ".dlsc"

            TraceDiagnostic("altdirectory " & result, Nothing, TraceLevel.Verbose)
            selectedEvidence(3) = altdirectory

            Try
                If IO.File.Exists(result) Then
                    Return result
                End If
            Catch ex As Exception
                ' Permissions errors, filename errors or generally unavailable directory
            End Try

        End If

        ' There are more strenuous checks that we could do here (like walk the whole callstack and look for evidence from as many assemblies as possible) but that's overkill, I think.

        ' Let's check asm.Location first, then check asm.CodeBase
        ' Yes, I should be using CodeBase for everything but I have encounterd xcopied assemblies and dynamically loaded assemblies without a CodeBase.

        If thisAsm.Location <> "" Then

            selectedEvidence(1) = IO.Path.GetDirectoryName(thisAsm.Location)
            result = IO.Path.GetDirectoryName(thisAsm.Location) & "\" & licenseName & ".dlsc"

            TraceDiagnostic("Checking asm.location " & selectedEvidence(1), Nothing, TraceLevel.Verbose)

            Try
                If IO.File.Exists(result) Then
                    Return result
                End If
            Catch ex As Exception

            End Try
        End If

        ' CodeBase is a file URI, so Uri.LocalPath turns it into a file path first.
        If thisAsm.CodeBase <> "" Then
            result = thisAsm.CodeBase
            Dim assemblyUri As Uri
            Dim thispath As IO.DirectoryInfo
            Dim licenseFile As IO.FileInfo

            Try
                assemblyUri = New Uri(result)
                thispath = New IO.DirectoryInfo(assemblyUri.LocalPath)

                licenseFile = New IO.FileInfo(thispath.Parent.FullName & "\" & licenseName & ".dlsc")

                selectedEvidence(2) = thispath.Parent.FullName

                TraceDiagnostic("Checking by codeBase " & selectedEvidence(2), Nothing, TraceLevel.Verbose)

                If IO.File.Exists(licenseFile.FullName) Then
                    Return licenseFile.FullName
                End If
            Catch ex As Exception
            End Try
        End If

        ' Final default location well be in the executing assembly, not this one, but using the supplied licensename.

        If Environment.OSVersion.Version.Major >= 6 Then ' Vista and later use virtualized directories, typically.
            ' Default to exsiting directory, executing directory, then app data.
            Try
                Dim finalEvidence As String = ""
                For Each Item As String In selectedEvidence
                    If Item <> "" Then
                        result = MapPathToAppData(Item) & "\" & licenseName & ".dlsc"
                        If IO.File.Exists(result) Then
                            Return result
                        End If
                    End If
                Next
                finalEvidence = ""
                ' If no mapped folder holds the file, the highest filled slot is used,
                ' preferring the explicit directory. Its path is returned even though no file
                ' exists there yet.
                For itempos As Integer = 3 To 0 Step -1
                    If selectedEvidence(itempos) <> "" Then
                        finalEvidence = MapPathToAppData(selectedEvidence(itempos))
                        Exit For
                    End If
                Next

                If finalEvidence <> "" Then
                    result = finalEvidence & "\" & licenseName & ".dlsc"
                    ' The folder is created unless suppressDirectoryCreate is set. If creation
                    ' fails, the search falls through to the last resort below.
                    If Not IO.Directory.Exists(finalEvidence) And Not suppressDirectoryCreate Then
                        ' If the directory doesn't exist, try to create it
                        Try
                            TraceDiagnostic("Creating directory " & finalEvidence, Nothing, TraceLevel.Verbose)
                            IO.Directory.CreateDirectory(finalEvidence)
                            licenseFileFound = False
                            Return result
                        Catch ex As Exception
                        End Try
                    Else
                        If Not IO.File.Exists(result) Then
                            licenseFileFound = False ' No license file here.... 
                        End If
                        Return result
                    End If

                End If
            Catch ex As Exception
                Throw ex
            End Try

        End If

        ' The last resort is the folder beside this library, returned even when no file exists
        ' there.
        result = Reflection.Assembly.GetExecutingAssembly.CodeBase

        TraceDiagnostic("Checking by executing assembly " & result, Nothing, TraceLevel.Verbose)


        Try
            Dim assemblyUri = New Uri(result)
            Dim thispath As New IO.DirectoryInfo(assemblyUri.LocalPath)

            Dim licenseFile As New IO.FileInfo(thispath.Parent.FullName & "\" & licenseName & ".dlsc")
            If Not IO.File.Exists(licenseFile.FullName) Then
                licenseFileFound = False
            End If

            Return licenseFile.FullName
        Catch ex As Exception

        End Try

        licenseFileFound = False
        Return Nothing

    End Function

    ''' <summary>
    ''' Separators and colons become underscores so that a whole path forms a single folder
    ''' name. For example, "C:\Program Files\App" maps to "C__Program Files_App" under
    ''' CommonApplicationData.
    ''' </summary>
    Private Shared Function MapPathToAppData(ByVal basepath As String) As String
        Dim suffix As String = basepath
        suffix = suffix.Replace(IO.Path.DirectorySeparatorChar, "_")
        suffix = suffix.Replace(IO.Path.AltDirectorySeparatorChar, "_")
        suffix = suffix.Replace(":", "_")

        Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\" & suffix
    End Function


    Friend Shared Function LicenseFileRelativePath(ByVal licenseName As String) As String
        Return "License\" & licenseName & ".dlsc"
    End Function

    ''' <summary>
    ''' Validate that name and keys are formed in appropriate manner
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="keys"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ValidateLicenseNames(ByVal name As String, ByVal keys() As String)

        ' Static keeps one Regex for every call. It accepts word characters plus / = + and -,
        ' so "My_App-2" passes while "my app" fails on the space.
        Static nameValidator As New Regex("^(\w|[/=\+-])+$")

        Dim searchName As String

        ' Names may be up to 50 characters and keys up to 64. A bad key is reported together
        ' with its name as "name:key".
        If name = "" OrElse name.Length > 50 OrElse Not nameValidator.IsMatch(name) Then
            Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadName, name)
        End If

        For Each searchName In keys
            If searchName = "" OrElse searchName.Length > 64 OrElse Not nameValidator.IsMatch(searchName) Then
                Throw MachineLicenseException.CreateException(MachineLicenseException.MachineLicenseExceptionTypes.BadName, name & ":" & searchName)
            End If
        Next
    End Sub

    Friend Shared Sub ValidateLicenseName(ByVal name As String, ByVal key As String)
        ValidateLicenseNames(name, New String() {key})
    End Sub

End Class
