' Checks the helper against Mono's own file-backed registry; each test removes the keys and files it makes.
Public Class PublicModuleTests
	Implements IDisposable

	Private Const LayersPath As String = "Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers"
	Private ReadOnly helper As Type = Type.GetType("UACHelper.PublicModule, UACHelper", True)
	Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
	' Without MONO_IOMAP, Main's backslash paths name files in root beside this folder.
	Private ReadOnly folder As String = Path.Combine(root, "app")
	Private createdKey As String

	' Remembers the highest key below Software that does not exist yet, so that Dispose removes it; Mono's
	' registry keeps Software itself, as Windows does.
	Public Sub New()
		Directory.CreateDirectory(folder)
		Dim parts = LayersPath.Split("\"c)
		For i = 2 To parts.Length
			Dim key = String.Join("\", parts, 0, i)
			If Registry.CurrentUser.OpenSubKey(key) Is Nothing Then
				createdKey = key
				Exit For
			End If
		Next
	End Sub

	Private Function CreateLayers() As RegistryKey
		Return Registry.CurrentUser.CreateSubKey(LayersPath)
	End Function

	Private Function NewFile(ByVal name As String) As String
		File.WriteAllText(name, "")
		Return name
	End Function

	Private Sub Invoke(ByVal method As String, ByVal appPath As String)
		helper.GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {appPath})
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If createdKey IsNot Nothing Then Registry.CurrentUser.DeleteSubKeyTree(createdKey, False)
		Directory.Delete(root, True)
	End Sub

	<Fact>
	Public Sub SetRunAsAdminMarksAnExistingFileAndSkipsAMissingOne()
		Dim layers = CreateLayers()
		Dim app = NewFile(Path.Combine(folder, "Launcher.exe"))
		Dim missing = Path.Combine(folder, "Missing.exe")
		Invoke("SetRunAsAdmin", app)
		Invoke("SetRunAsAdmin", missing)
		Assert.Equal("RUNASADMIN", layers.GetValue(app))
		Assert.Null(layers.GetValue(missing))
	End Sub

	<Fact>
	Public Sub SetRunAsAdminWithoutLayersKeyCreatesItAndMarksTheFile()
		Assert.Null(Registry.CurrentUser.OpenSubKey(LayersPath))
		Dim app = NewFile(Path.Combine(folder, "Launcher.exe"))
		Invoke("SetRunAsAdmin", app)
		Using layers = Registry.CurrentUser.OpenSubKey(LayersPath)
			Assert.Equal("RUNASADMIN", layers.GetValue(app))
		End Using
	End Sub

	<Fact>
	Public Sub ClearRunAsAdminRemovesTheValueAndSkipsAnAbsentOne()
		Dim layers = CreateLayers()
		Dim app = Path.Combine(folder, "Launcher.exe")
		layers.SetValue(app, "RUNASADMIN")
		Invoke("ClearRunAsAdmin", app)
		Invoke("ClearRunAsAdmin", app)
		Assert.Null(layers.GetValue(app))
	End Sub

	<Fact>
	Public Sub MainOffVistaLeavesTheRegistryAsItWas()
		Dim layers = CreateLayers()
		Dim exe = Path.Combine(folder, "UACHelper.exe")
		File.Copy(helper.Assembly.Location, exe)
		' Built as Main builds them, so the files are found under MONO_IOMAP or without it.
		Dim iPhoneApp = folder + "\iPhone\Launcher.exe"
		For Each name In {"iPhone", "Mobile", "Android"}
			Directory.CreateDirectory(Path.Combine(folder, name))
			NewFile(folder + "\" + name + "\Launcher.exe")
		Next
		layers.SetValue(iPhoneApp, "RUNASADMIN")
		' Closing writes the key to disk and drops Mono's cached copy, so the reads below see the program's changes.
		layers.Close()
		For Each args In {"", "/clear"}
			Dim run = Process.Start(New ProcessStartInfo("mono", """" + exe + """ " + args) With {.UseShellExecute = False})
			run.WaitForExit()
			Assert.Equal(0, run.ExitCode)
		Next
		Using after = Registry.CurrentUser.OpenSubKey(LayersPath)
			Assert.Equal({iPhoneApp}, after.GetValueNames())
		End Using
	End Sub
End Class
