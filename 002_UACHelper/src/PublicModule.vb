' On Vista only, marks or unmarks three launcher executables beside this program so Windows runs
' them elevated, using per-user compatibility-layer values named by each full path.
Imports Microsoft.Win32
Module PublicModule
	Sub Main()
		If My.Computer.Info.OSFullName.ToLower.IndexOf("vista") > 0 Then
			Dim FolderPath As String = My.Application.Info.DirectoryPath.TrimEnd("\"c)
			Dim iPhoneApp As String = FolderPath + "\iPhone\Launcher.exe"
			Dim MobileApp As String = FolderPath + "\Mobile\Launcher.exe"
			Dim AndroidApp As String = FolderPath + "\Android\Launcher.exe"
			' No arguments sets the flag, a first argument of "/clear" removes it, and any other
			' argument does nothing.
			If My.Application.CommandLineArgs.Count = 0 Then
				SetRunAsAdmin(iPhoneApp)
				SetRunAsAdmin(MobileApp)
				SetRunAsAdmin(AndroidApp)
			ElseIf My.Application.CommandLineArgs.Item(0).Trim.ToLower = "/clear" Then
				ClearRunAsAdmin(iPhoneApp)
				ClearRunAsAdmin(MobileApp)
				ClearRunAsAdmin(AndroidApp)
			End If
		End If
	End Sub
	Private Sub SetRunAsAdmin(ByVal appPath As String)
		If My.Computer.FileSystem.FileExists(appPath) = True Then
			Try
				Dim appCompatFlags As RegistryKey
				' CreateSubKey opens Layers for writing, or creates it when no flag was ever set.
				appCompatFlags = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers")
				' The value name is the launcher's full path and its data the layer string.
				appCompatFlags.SetValue(appPath, "RUNASADMIN")
			Catch ex As Exception

			End Try
		End If
	End Sub
	Private Sub ClearRunAsAdmin(ByVal appPath As String)
		Try
			Dim appCompatFlags As RegistryKey
			appCompatFlags = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", True)
			' A missing key (OpenSubKey returns Nothing) or an absent value throws, and the empty
			' Catch ignores it.
			appCompatFlags.DeleteValue(appPath)
		Catch ex As Exception

		End Try
	End Sub
End Module
