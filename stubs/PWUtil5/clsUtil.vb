' Stand-in for the utility library PWUtil5: GUIDs, strings, files and the registry.
Imports Microsoft.Win32

Public Class clsGuid
    ''' <summary>A new GUID in upper case, in braces when asked.</summary>
    Public Shared Function GetGuid(ByVal braces As Boolean) As String
        Return Guid.NewGuid.ToString(If(braces, "B", "D")).ToUpper
    End Function
End Class

Public Class clsStringUtil
    ''' <summary>Takes the text up to the separator off the front of text and returns it.</summary>
    Public Shared Function NextString(ByRef text As String, ByVal separator As String) As String
        Dim pos As Integer = InStr(text, separator)
        Dim part As String
        If pos = 0 Then
            part = text
            text = ""
        Else
            part = Left(text, pos - 1)
            text = Mid(text, pos + Len(separator))
        End If
        Return part
    End Function

    ''' <summary>Puts the next |-separated part of values into each %s of text.</summary>
    Public Shared Function FillString(ByVal text As String, ByVal values As String) As String
        Dim result As String = ""
        Dim pos As Integer = InStr(text, "%s")
        While pos > 0
            result &= Left(text, pos - 1) & NextString(values, "|")
            text = Mid(text, pos + 2)
            pos = InStr(text, "%s")
        End While
        Return result & text
    End Function

    ''' <summary>Turns the two characters \n into a line break.</summary>
    Public Shared Function FormatString(ByVal text As String) As String
        Return Replace(text, "\n", vbCrLf)
    End Function
End Class

Public Class clsFile
    Public Shared Function FileExist(ByVal path As String) As Boolean
        Return File.Exists(path)
    End Function

    ''' <summary>Gives everybody full access to the file where the platform allows it.</summary>
    Public Shared Sub AllowAllAccess(ByVal path As String)
        Try
            Dim security As System.Security.AccessControl.FileSecurity = File.GetAccessControl(path)
            security.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
            File.SetAccessControl(path, security)
        Catch ex As PlatformNotSupportedException
            ' No access control lists here: the file keeps the access it was created with.
        End Try
    End Sub
End Class

Public Class clsRegistry
    ''' <summary>The value under hive\basepath\subpath, or defaultvalue when key or value is missing.</summary>
    Public Shared Function GetRegValue(ByVal hive As RegistryKey, ByVal basepath As String, ByVal subpath As String, ByVal name As String, ByVal defaultvalue As Object) As Object
        Using key As RegistryKey = hive.OpenSubKey(basepath & "\" & subpath)
            If key Is Nothing Then Return defaultvalue
            Return key.GetValue(name, defaultvalue)
        End Using
    End Function

    ''' <summary>The names of the subkeys of hive\basepath\subpath; none when the key is missing.</summary>
    Public Shared Function GetSubKeyNames(ByVal hive As RegistryKey, ByVal basepath As String, ByVal subpath As String) As String()
        Using key As RegistryKey = hive.OpenSubKey(basepath & "\" & subpath)
            If key Is Nothing Then Return New String() {}
            Return key.GetSubKeyNames
        End Using
    End Function
End Class

''' <summary>Writes traces and errors to System.Diagnostics.Trace.</summary>
Public Class PWDebug
    Public Shared Sub TraceIn()
        Trace.WriteLine("> " & Caller())
    End Sub

    Public Shared Sub TraceOut(Optional ByVal result As Object = Nothing)
        Trace.WriteLine("< " & Caller())
    End Sub

    Public Shared Sub ShowException(ByVal ex As Exception)
        Trace.WriteLine("Exception in " & Caller() & ": " & ex.ToString)
    End Sub

    Public Shared Sub ShowError(ByVal source As IPACTwareDescriptor, ByVal message As String)
        Trace.WriteLine("Error" & If(source Is Nothing, "", " of " & source.Id) & ": " & message)
    End Sub

    Private Shared Function Caller() As String
        Dim method As Reflection.MethodBase = New StackFrame(2).GetMethod
        Return method.DeclaringType.Name & "." & method.Name
    End Function
End Class
