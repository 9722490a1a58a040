' Builds the display version from the entry assembly's informational version, or from the
' executing assembly when there is no entry assembly. It returns a fixed text when no version is
' found or reading fails.
Option Strict On
Option Explicit On

Imports System.Reflection

Module AppInfo

    Public Function GetAppVersionString() As String
        Try
            Dim asm = Assembly.GetEntryAssembly()
            If asm Is Nothing Then asm = Assembly.GetExecutingAssembly()

            Dim infoAttr = asm.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()
            Dim infoText = infoAttr?.InformationalVersion

            If Not String.IsNullOrEmpty(infoText) Then

                ' Strip build metadata part (after "+") if present
                Dim pos = infoText.IndexOf("+"c)
                ' For example, '1.4.0+abc123' becomes '1.4.0'; a '+' at index 0 is kept.
                If pos > 0 Then
                    infoText = infoText.Substring(0, pos)
                End If

                Return $"DVRecipe {infoText}"
            End If

        Catch
        End Try

        Return "DVRecipe (version unknown)"
    End Function

End Module
