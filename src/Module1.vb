Imports System.IO
Imports Microsoft.Win32
Module Module1

    Sub Main(ByVal args As String())
        ' Expected arguments: <программа> <True/False>
        Try
            If args.Length = 2 Then
                Dim exefile As FileInfo = New FileInfo(args(0))

                Dim isTrue As Boolean = False
                If Boolean.TryParse(args(1), isTrue) Then
                    If exefile.Exists AndAlso exefile.FullName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then

                        RegCompStartRun(exefile.FullName, isTrue)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' The exit code is always 0, even when nothing was changed.
        Environment.Exit(0)
    End Sub

    Private Sub RegCompStartRun(ByVal startpath As String, ByVal enable As Boolean)
        Try
            Dim retKey As RegistryKey = Registry.LocalMachine
            ' Writing under HKLM needs administrator rights; without them this throws and the
            ' catch below ends the method silently.
            Dim retkey2 As RegistryKey = retKey.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")
            ' False means a missing value is not an error.
            retkey2.DeleteValue("MyDesktop", False)         'Dekstop删除自已的启动项
            If enable Then                                  '程序默认设置Run-autorun"
                ' Quoting keeps a path with spaces as one argument, e.g. C:\A B\x.exe is stored as
                ' "C:\A B\x.exe" -autorun.
                retkey2.SetValue("EvdaDor", """" & startpath & """" & " -autorun")
            Else
                retkey2.DeleteValue("EvdaDor", False)
            End If
            retkey2.Close()
            retKey.Close()
        Catch ex As Exception
        End Try
    End Sub

End Module
