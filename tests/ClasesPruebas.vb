' The LISP functions, called as the host calls them: on one instance of Clases, with a ResultBuffer.
Public Class ClasesPruebas
    ''' <summary>
    ''' xUnit makes a new instance of the test class for each test, so every test starts with its
    ''' own Clases.
    ''' </summary>
    Private ReadOnly clases As New Clases
    Private ReadOnly punto As New Point3d(10, 20, 0)

    ''' <summary>
    ''' Strings become Text, Point3d values become Point3d, and anything else, such as a database
    ''' object, becomes VlaObject. For example, Lisp(carpeta, "puerta", punto) gives Text, Text,
    ''' Point3d as the arguments of the LISP call.
    ''' </summary>
    Private Shared Function Lisp(ParamArray valores As Object()) As ResultBuffer
        Return New ResultBuffer(valores.Select(Function(v) New TypedValue(If(TypeOf v Is String, LispDataType.Text, If(TypeOf v Is Point3d, LispDataType.Point3d, LispDataType.VlaObject)), v)).ToArray())
    End Function

    Private Shared Function Valor(ByVal resultado As Object) As TypedValue
        ' Only the first value is read. A result that is Nothing, or that is not a ResultBuffer,
        ' throws here.
        Return CType(resultado, ResultBuffer).AsArray()(0)
    End Function

    ' Runs accion and closes the message box that it shows; gives back the box's text.
    Private Shared Function Mensaje(ByVal accion As Action) As String
        Dim texto As String = Nothing
        ' A Windows.Forms timer ticks only from a message loop, which runs while the box shown by
        ' accion waits modally. Each tick reads the non-public field msgbox_text of every open
        ' form and then closes the form. If no box appears, texto stays Nothing.
        Using reloj As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler reloj.Tick, Sub()
                                       For Each caja As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                           texto = caja.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(caja)
                                           caja.Close()
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return texto
    End Function

    ' Runs the host with the plug-in, hands it a LISP call and gives back what it prints.
    Private Shared Function Anfitrion(ByVal llamada As String) As String
        ' With no drawing argument the host opens a new database, and it loads Tool_LoadApp.dll
        ' from the test output folder.
        Dim inicio As New ProcessStartInfo("mono", "Bricscad.exe Tool_LoadApp.dll") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Using proceso As Process = Process.Start(inicio)
            proceso.StandardInput.Write(llamada & vbLf)
            ' Closing the input makes the host's ReadLine give Nothing after the one call, so its
            ' loop ends and the process exits. If it still runs after 60 seconds, it is killed.
            proceso.StandardInput.Close()
            If Not proceso.WaitForExit(60000) Then proceso.Kill()
            Return proceso.StandardOutput.ReadToEnd()
        End Using
    End Function

    ' A folder holding the block file puerta.dwg, with two attribute definitions.
    Private Shared Function Carpeta() As String
        Dim ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(ruta)
        ' In the stub's drawing format, each of these lines gives an attribute definition: tag
        ' NUMERO with text 1, and tag NOMBRE with text "puerta simple". The text stays whole
        ' because each line is split into at most three parts.
        IO.File.WriteAllLines(IO.Path.Combine(ruta, "puerta.dwg"), {"ATTDEF NUMERO 1", "ATTDEF NOMBRE puerta simple"})
        Return ruta
    End Function

    ' The ids in the block of the layout Tool_Pollo.
    Private Shared Function EnTool_Pollo(ByVal db As Database) As List(Of ObjectId)
        Dim ids As New List(Of ObjectId)
        ' Only the layout named exactly Tool_Pollo is read, and its block's ids come in the order
        ' that the block lists them.
        For Each entrada As DictionaryEntry In CType(db.LayoutDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)
            If entrada.Key = "Tool_Pollo" Then
                For Each id As ObjectId In CType(CType(CType(entrada.Value, ObjectId).GetObject(OpenMode.ForRead), Layout).BlockTableRecordId.GetObject(OpenMode.ForRead), BlockTableRecord)
                    ids.Add(id)
                Next
            End If
        Next
        Return ids
    End Function

    Private Shared Function TieneBloque(ByVal db As Database, ByVal nombre As String) As Boolean
        Return CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable).Has(nombre)
    End Function

    <Fact>
    Public Sub InsertDWGInsertaElBloqueConSusAtributos()
        Dim db As Database = UtilidadesPruebas.Abrir("LAYOUT Tool_Pollo")
        Dim bloques As String = Carpeta()
        Dim id As ObjectId = Valor(clases.InsertDWG(Lisp(bloques, "puerta", punto))).Value
        ' Exactly one entity lands in the Tool_Pollo layout, and it is the returned reference.
        Assert.Equal({id}, EnTool_Pollo(db))
        Dim referencia As BlockReference = id.GetObject(OpenMode.ForRead)
        Assert.Equal(punto, referencia.Position)
        ' The attributes come in the order of the definitions in puerta.dwg, and each carries its
        ' definition's text.
        Assert.Equal({"NUMERO=1", "NOMBRE=puerta simple"}, referencia.AttributeCollection.Select(Function(a) CType(a.GetObject(OpenMode.ForRead), AttributeReference)).Select(Function(a) a.Tag & "=" & a.TextString))
        ' The second insert takes the definition already in the drawing: the file is not needed.
        IO.File.Delete(IO.Path.Combine(bloques, "puerta.dwg"))
        Dim otra As ObjectId = Valor(clases.InsertDWG(Lisp(bloques, "puerta", punto))).Value
        Assert.Equal({id, otra}, EnTool_Pollo(db))
    End Sub

    <Fact>
    Public Sub InsertDWGSinLayoutOSinFicheroNoCambiaNada()
        Dim db As Database = UtilidadesPruebas.Abrir("LAYOUT Otro")
        ' Without a layout named Tool_Pollo, InsertDWG gives a null id and does not load the
        ' definition. With the layout but no ventana.dwg file, it also gives a null id and places
        ' nothing.
        Assert.True(Valor(clases.InsertDWG(Lisp(Carpeta(), "puerta", punto))).Value.IsNull)
        Assert.False(TieneBloque(db, "puerta"))
        db = UtilidadesPruebas.Abrir("LAYOUT Tool_Pollo")
        Assert.True(Valor(clases.InsertDWG(Lisp(Carpeta(), "ventana", punto))).Value.IsNull)
        Assert.False(TieneBloque(db, "ventana"))
        Assert.Empty(EnTool_Pollo(db))
    End Sub

    <Fact>
    Public Sub InsertDWGSinPuntoCargaSoloLaDefinicion()
        Dim db As Database = UtilidadesPruebas.Abrir("LAYOUT Tool_Pollo")
        ' With no insertion point, the definition is loaded but nothing is placed, and the id is
        ' null.
        Assert.True(Valor(clases.InsertDWG(Lisp(Carpeta(), "puerta"))).Value.IsNull)
        Assert.True(TieneBloque(db, "puerta"))
        Assert.Empty(EnTool_Pollo(db))
    End Sub

    <Fact>
    Public Sub GetObjectIdDaElIdComoTexto()
        Dim db As Database = UtilidadesPruebas.Abrir()
        Dim resultado As TypedValue = Valor(clases.GetObjectId(Lisp(db.LayerTableId.GetObject(OpenMode.ForRead))))
        Assert.Equal(LispDataType.Text, resultado.TypeCode)
        ' The text is the id's ToString, which in the stub is the object's handle in decimal.
        Assert.Equal(db.LayerTableId.ToString(), resultado.Value)
    End Sub

    <Fact>
    Public Sub LoadAppDescifraLaAplicacion()
        Dim apps As String = Carpeta()
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DALVALIO\Tools", "RUTAAPP", apps)
        ' Mono writes the key to its file later; the host, another process, reads it from there.
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\DALVALIO\Tools").Flush()
        Dim zip As String = IO.Path.Combine(apps, "prueba.zip")
        ' The file holds 5000 bytes that repeat 0 to 250. Since 5000 is 312 blocks of 16 plus 8,
        ' decryption must also remove the padding that fills the last block.
        IO.File.WriteAllBytes(zip, Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray())
        ' Made as the README says, with the password that LoadApp hands DecryptFile.
        Process.Start("openssl", "enc -aes-256-cbc -pbkdf2 -pass pass:klgngnhld0 -in " & zip & " -out " & apps & "/prueba.app_tmp.zip").WaitForExit()
        ' LoadApp returns Nothing and leaves the decrypted copy in the temporary folder as
        ' name.app_tmp.zip, whose bytes must match the original.
        Assert.Null(clases.LoadApp(Lisp("prueba")))
        Dim temporal As String = IO.Path.GetTempPath() & "prueba.app_tmp.zip"
        Assert.Equal(IO.File.ReadAllBytes(zip), IO.File.ReadAllBytes(temporal))
        ' "+ -c" loads it with the document's context, as one whole expression; "+ -r" loads nothing.
        Assert.Contains("(vl-catch-all-apply '(lambda ()   " & vbCrLf & "    (command """ & temporal & """ -toolloaddoc ""prueba"" C""prueba"" )" & vbCrLf & ") nil)" & vbLf & "nil", Anfitrion("(arxLoadApp ""prueba+ -c"")"))
        clases.LoadApp(Lisp("prueba+ -r"))
        ' The "+ -r" call must remove the decrypted copy that the first call left behind.
        Assert.False(IO.File.Exists(temporal))
    End Sub

    <Fact>
    Public Sub LoadAppSinFicheroAvisaYNoDejaTemporal()
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DALVALIO\Tools", "RUTAAPP", Carpeta())
        Dim temporal As String = IO.Path.GetTempPath() & "noexiste.app_tmp.zip"
        ' A leftover copy from before checks that LoadApp removes it even when the encrypted file
        ' is missing and only the warning is shown.
        IO.File.WriteAllText(temporal, "de antes")
        Assert.StartsWith("No se encuentra el fichero ", Mensaje(Sub() clases.LoadApp(Lisp("noexiste"))))
        Assert.False(IO.File.Exists(temporal))
    End Sub

    <Fact>
    Public Sub ShowDialogoEsperaAlProgramaSalvoConModal()
        Dim marca As String = IO.Path.Combine(Carpeta(), "marca")
        ' Set beforehand so that the later assertion shows StartDialogo clearing this value to an
        ' empty text.
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TORTATIA\Enterprise", "sOriginal", "de antes")
        Assert.Equal(LispDataType.T_atom, Valor(clases.StartDialogo(Lisp("/bin/sh", "-c ""sleep 1; touch " & marca & """"))).TypeCode)
        ' The file exists as soon as the call returns, so StartDialogo waited for the one-second
        ' program.
        Assert.True(IO.File.Exists(marca))
        Assert.Equal("", Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TORTATIA\Enterprise", "sOriginal", Nothing))
        IO.File.Delete(marca)
        Assert.Equal(LispDataType.T_atom, Valor(clases.StartDialogo(Lisp("/bin/sh", "-c ""sleep 2; touch " & marca & """ -modal"))).TypeCode)
        ' With -modal at the end of the arguments, the call returns before the two-second program
        ' makes the file.
        Assert.False(IO.File.Exists(marca))
    End Sub

    <Fact>
    Public Sub ShowDialogoSinProgramaAvisa()
        Dim resultado As Object = Nothing
        ' A missing program shows this warning with its path, and the call then gives Nil.
        Assert.Equal("No se encuentra el programa /no/existe. Compruebe la instalación.", Mensaje(Sub() resultado = clases.StartDialogo(Lisp("/no/existe", ""))))
        Assert.Equal(LispDataType.Nil, Valor(resultado).TypeCode)
    End Sub

    <Fact>
    Public Sub BorrarClaveRegistroBorraElArbol()
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\PruebaToolLoadApp\Hija").Close()
        ' The key has a child, so deletion must take the whole tree. A second call on the deleted
        ' key gives Nil instead of failing.
        Assert.Equal(LispDataType.T_atom, Valor(clases.BorrarClaveRegistro(Lisp("Software\PruebaToolLoadApp"))).TypeCode)
        Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\PruebaToolLoadApp"))
        Assert.Equal(LispDataType.Nil, Valor(clases.BorrarClaveRegistro(Lisp("Software\PruebaToolLoadApp"))).TypeCode)
    End Sub
End Class
