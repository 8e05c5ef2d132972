Imports Microsoft.Win32

Namespace CustomControl

''' <summary>
''' Detects .NET Compact Framework.
''' </summary>
''' <remarks></remarks>
Public Class cDetectCFVersion
    ''' <summary>
    ''' Detects if this device has .NET Compact Framework 2.0.
    ''' </summary>
    ''' <returns>True or false.</returns>
    ''' <remarks>Detects the compact framework component on the device.</remarks>
    Public Shared Function IsCorrectFrameWork() As Boolean

        ' The result is True when the framework key cannot be opened. When it opens, the result is
        ' True only if a subkey starts with 2.0., otherwise False.
        Dim bCorrectCFLibrary As Boolean = False
        Dim rkValue As RegistryKey = Nothing
        Dim szSubKeys() As String

        '/ Find out if the client is running on 2.0,
        '/ Only allow if verision 2.0.X.
        '/ Then there's should be a folder like 2.0.50727.

        Dim szRegPathFramework As String = String.Empty
        szRegPathFramework = ".NETFramework"

        Try
            ' The key is opened read-only. If access is refused the exception is swallowed and
            ' the key is treated as missing.
            rkValue = Registry.LocalMachine.OpenSubKey("Software\Microsoft\" & szRegPathFramework, False)
        Catch ex As Exception
            rkValue = Nothing
        End Try

        If Not rkValue Is Nothing Then
            Try
                szSubKeys = rkValue.GetSubKeyNames
            Catch ex As Exception
                szSubKeys = Nothing
            End Try
            ' The subkey names are already copied, so the key is closed before scanning them.
            rkValue.Close()
            If Not szSubKeys Is Nothing Then
                Dim szHold As String
                For Each szHold In szSubKeys
                    If Not szHold Is Nothing Then
                        ' The leading v is removed so v2.0.50727 compares as 2.0.50727 against the
                        ' first four characters.
                        szHold = szHold.Replace("v", String.Empty)
                    End If
                    If szHold.Length >= 4 Then
                        If Mid(szHold, 1, 4) = "2.0." Then
                            Return True
                        End If
                    End If
                Next szHold
            End If
        Else
            bCorrectCFLibrary = True
        End If
        Return bCorrectCFLibrary

    End Function

End Class
End Namespace
