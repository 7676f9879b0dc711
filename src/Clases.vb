Imports Bricscad.ApplicationServices
Imports UtilidadesNET
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.GraphicsInterface
Imports Bricscad.EditorInput
Imports UtilidadesCAD

''' <summary>
''' Exposes LISP-callable functions to the host CAD application; each one reads its arguments from a
''' ResultBuffer and answers with a ResultBuffer holding nil, T, text or an ObjectId.
''' </summary>
Public Class Clases
    Private idioma As New CALDATOControles.Idiomas
    ''' <summary>
    ''' Appended both to the encrypted source file name and to the local temporary copy, so the two
    ''' files share the name pattern "&lt;name&gt;.app_tmp.zip".
    ''' </summary>
    Private SufijoTmp As String = "_tmp.zip"
    Private Declare Function SetForegroundWindow Lib "USER32" (ByVal hwnd As Long) As Long
    Private Declare Function SetFocus Lib "USER32" (ByVal hwnd As IntPtr) As Object
    ''' <summary>
    ''' Hands a LISP expression string to the host, which evaluates it later rather than inside the
    ''' calling function.
    ''' </summary>
    Private Declare Auto Function ads_queueexpr Lib "brx12.dll" (ByVal sMacro As String) As Int32

    <LispFunction("arxLoadApp")>
    Function LoadApp(ByVal args As ResultBuffer) As Object
        Try
            '(arxLoadApp "filename" [5s-RestartDocument])
            If Not args Is Nothing Then
                ' The first argument may carry one option after a "+ " separator, e.g. "miapp+
                ' -r"; any further arguments are ignored.
                Dim FILE_NAME As String = args.AsArray(0).Value
                Dim withcontext As Boolean = False
                Dim runcommand As Boolean = False
                If (FILE_NAME.Contains("+ ") = True) Then
                    ' Tracing "miapp+ -r": the split gives "miapp" and " -r", and Trim turns the
                    ' second into "-r", which sets runcommand. An unknown option leaves both flags
                    ' False.
                    Dim aryArguments As Object = FILE_NAME.Split("+"c)
                    FILE_NAME = aryArguments(0)
                    Select Case Trim(aryArguments(1))
                        Case "-c"
                            withcontext = True
                        Case "-r"
                            runcommand = True
                    End Select
                End If
                Dim NombreFichero As String = FILE_NAME & ".app"
                ' GetTempPath ends with a separator, so "miapp" becomes "<temp>miapp.app_tmp.zip".
                Dim ficheroTMP As String = IO.Path.GetTempPath & NombreFichero & SufijoTmp
                Dim miFICHERO As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(ficheroTMP)

                'Borramos el fichero por si ya existe
                If miFICHERO.Exists Then miFICHERO.Delete()

                ' With -r, only the stale temporary copy is removed, nothing is decrypted or
                ' queued, and the function returns Nothing.
                If Not runcommand Then
                    Dim MiRegistro = New CALDATOControles.RegWin(True)
                    ' The folder holding the encrypted applications is read from the registry, so
                    ' ruta2 depends on that value being present.
                    Dim ruta As String = MiRegistro.Leer_Valor("HKEY_LOCAL_MACHINE\SOFTWARE\DALVALIO\Tools", "RUTAAPP", False, False)
                    Dim ruta2 As String = ruta & "\" & NombreFichero & SufijoTmp

                    Dim miFICHEROCIFRADO As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(ruta2)

                    'existe el cifrado, lo descifro
                    If miFICHEROCIFRADO.Exists Then
                        Dim Desencriptar = New CALDATOControles.Utilidades.Encriptar
                        'descifrar el tmp en local
                        Desencriptar.DecryptFile(ruta2, ficheroTMP, "klgngnhld0")

                        ' FileInfo caches its Exists state from before the decryption, so it must
                        ' be refreshed to see the new file.
                        miFICHERO.Refresh()
                        If miFICHERO.Exists Then

                            ' Backslashes become forward slashes and quotes are escaped so the
                            ' path can sit inside a quoted LISP string.
                            Dim descArchivoTMP As String = ficheroTMP.Replace("\", "/").Replace("""", "\""")
                            Dim nombreLisp As String = FILE_NAME.Replace("\", "\\").Replace("""", "\""")
                            ' The command receives the temporary path, then "-toolloaddoc" and the
                            ' name only when -c was given, then "C" followed by the quoted name.
                            ' vl-catch-all-apply keeps an error in that command from aborting the
                            ' queued evaluation.
                            Dim msg As String = "(vl-catch-all-apply '(lambda ()   " + vbCrLf + "    (command " + """" + descArchivoTMP + """" + " " & IIf(withcontext, "-toolloaddoc """ & nombreLisp & """", "") & " C" & """" & nombreLisp & """" & " )" & vbCrLf & ") nil)"

                            ' The expression runs after this function returns, so the caller gets
                            ' Nothing back whether or not the load later succeeds.
                            ads_queueexpr(msg)
                        Else
                            MsgBox("No se ha podido descifrar la aplicación " + FILE_NAME, MsgBoxStyle.Critical, MiRegistro.NombreEmpresa)
                        End If
                    Else
                        MsgBox(idioma.msg("No se encuentra el fichero ") + ruta2, MsgBoxStyle.Critical, MiRegistro.NombreEmpresa)
                    End If
                End If
            End If
        Catch ex As Teigha.Runtime.Exception
            ' Only Teigha exceptions are turned into nil; any other exception reaches the caller.
            Return New ResultBuffer(New TypedValue(CInt(LispDataType.Nil), False))
        Finally
        End Try
    End Function

    <LispFunction("vla-Get-objectId-2008-64")>
    Function GetObjectId(ByVal args As ResultBuffer) As Object
        Dim result As String = Nothing
        Try
            If Not args Is Nothing Then
                Dim objeto As Object = args.AsArray(0).Value
                If objeto IsNot Nothing Then
                    ' ObjectId is read through late binding, so the argument must be an object
                    ' exposing that property.
                    result = objeto.ObjectId.ToString
                End If
            End If
        Catch ex As Teigha.Runtime.Exception
            Return New ResultBuffer(New TypedValue(CInt(LispDataType.Nil), False))
        Finally
        End Try
        ' When no arguments or a null value arrive, a text value holding Nothing is still
        ' returned.
        Return New ResultBuffer(New Teigha.DatabaseServices.TypedValue(CInt(LispDataType.Text), result))
    End Function
    <LispFunction("InsertDWG")>
    Function InsertDWG(ByVal args As ResultBuffer) As Object
        Dim dwgName As String = args.AsArray(0).Value
        Dim mBlockName As String = args.AsArray(1).Value
        Dim mInsertionPt As Point3d = New Point3d(0, 0, 0)
        Dim TieneInsertionPt As Boolean = False
        ' The insertion point is optional; without it the origin is passed along with
        ' TieneInsertionPt = False.
        If args.AsArray().Length > 2 Then
            mInsertionPt = CType(args.AsArray(2).Value, Point3d)
            TieneInsertionPt = True
        End If
        Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim db As Teigha.DatabaseServices.Database = doc.Database
        ' The insertion itself is done by UtilidadesNET.AutoCAD.InsertBlock in the active
        ' document's database, and its ObjectId is returned to LISP.
        Dim objId As ObjectId = UtilidadesNET.AutoCAD.InsertBlock(db, "Tool_Pollo", dwgName, mBlockName, mInsertionPt, TieneInsertionPt)

        Return New Teigha.DatabaseServices.ResultBuffer(New Teigha.DatabaseServices.TypedValue(CInt(LispDataType.ObjectId), objId))
    End Function
    <LispFunction("BorrarClaveRegistro")>
    Function BorrarClaveRegistro(ByVal args As Teigha.DatabaseServices.ResultBuffer) As Object
        Try
            Dim ClaveHM As String = args.AsArray(0).Value.ToString
            Dim hkcu As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            ' The key path is relative to HKEY_CURRENT_USER and is opened only to test whether it
            ' exists.
            Dim miclave As Microsoft.Win32.RegistryKey = hkcu.OpenSubKey(ClaveHM)

            If Not miclave Is Nothing Then
                ' DeleteSubKeyTree removes the key together with all of its subkeys.
                hkcu.DeleteSubKeyTree(ClaveHM)
                hkcu.Close()
                miclave.Close()
            Else
                ' A missing key yields nil, while a deleted one yields T.
                Return New ResultBuffer(New TypedValue(CInt(LispDataType.Nil), False))
            End If
            Return New ResultBuffer(New TypedValue(CInt(LispDataType.T_atom), True))
        Catch ex As Teigha.Runtime.Exception
            Return New ResultBuffer(New TypedValue(CInt(LispDataType.Nil), False))
        End Try
    End Function

    <LispFunction("ShowDialogo")>
    Function StartDialogo(ByVal args As ResultBuffer) As Object
        'Establecemos el idioma
        idioma.FuerzoClaveIdioma("ToolLoadApp", Nothing)
        Dim sExtensionDoc As String
        Dim modal As Boolean = False

        Try
            Dim ruta As String = args.AsArray(0).Value
            Dim param2 As String = args.AsArray(1).Value
            ' Any "-modal" inside the second argument sets modal. That same string is also passed
            ' unchanged to the launched program as its command line.
            If param2.Contains("-modal") = True Then modal = True
            Dim miFICHERO As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(ruta)
            If miFICHERO.Exists Then
                Dim miregistro = New CALDATOControles.RegWin(True)
                miregistro.Escribir_Valor("HKEY_LOCAL_MACHINE\SOFTWARE\TORTATIA\Enterprise", "sOriginal", sExtensionDoc, False, False, True)

                Dim myInstance As New Process
                'ejecutamos el programa
                Dim myProcessStartInfo As New ProcessStartInfo(ruta, param2)
                myInstance.StartInfo = myProcessStartInfo
                myInstance.Start()

                ' Without -modal, this keeps pumping Windows messages until the launched program
                ' exits. With -modal, the function returns at once.
                If modal = False Then
                    Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop Until myInstance.HasExited
                End If

                ' A process that is still running is not disposed, and control goes straight to
                ' the T result.
                If Not myInstance.HasExited Then Exit Try
                'Liberamos el proceso
                myInstance.Dispose()

            Else
                MsgBox(idioma.msg(1, "No se encuentra el programa ") + ruta + idioma.msg(2, ". Compruebe la instalación."), MsgBoxStyle.Critical, idioma.msg(3, "Error"))
                Return New ResultBuffer(New TypedValue(CInt(LispDataType.Nil), False))
            End If
        Catch ex As Teigha.Runtime.Exception
            MsgBox(idioma.msg(4, "Se ha producido un error: ") + ex.Message + idioma.msg(5, ". Contacte con el soporte técnico."), MsgBoxStyle.Critical, idioma.msg(6, "Error"))
            Return New ResultBuffer(New TypedValue(CInt(LispDataType.Nil), False))
        Finally

        End Try
        ' T means only that the program was started, and that it has ended when -modal was absent.
        Return New ResultBuffer(New TypedValue(CInt(LispDataType.T_atom), True))
    End Function
End Class
