Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices.Filters
Imports Teigha.Colors
Imports Teigha.GraphicsInterface
Imports Teigha.BoundaryRepresentation

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports Bricscad.Runtime
Imports Bricscad.Internal
Imports Bricscad.GraphicsInterface
Public Class UtilidadesNET

    Public Class Geometria
        'Este metodo calcula o retorna el angulo entre dos puntos
        Public Function Angle(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
            ' Z is ignored, and the angle is measured in the world XY plane in radians. For
            ' example, (0,0) to (0,1) gives π/2.
            Dim vector As Vector2d = New Vector2d(p2.X - p1.X, p2.Y - p1.Y)
            Return vector.Angle
        End Function
        Public Function Angle(ByVal pt1 As Point3d, ByVal pt2 As Point3d, ByVal ed As Editor) As Double
            Dim ucs As CoordinateSystem3d = ed.CurrentUserCoordinateSystem.CoordinateSystem3d
            Dim plan As Plane = New Plane(ucs.Origin, ucs.Xaxis, ucs.Yaxis)
            ' The angle is measured in the current UCS plane, so it differs from the other
            ' overload when the UCS is rotated or tilted.
            Return (pt2 - pt1).AngleOnPlane(plan)
        End Function
        'Retorna un punto dada un punto base, el angulo y la distancia
        Public Function Polar(ByVal basepoint As Point3d, ByVal angle As Double, ByVal distance As Double) As Point3d
            ' The angle is in radians and Z is kept from the base point. For example, base
            ' (1,2,3), angle 0 and distance 5 give (6,2,3).
            Dim pt As Point3d = New Point3d(basepoint.X + distance * Math.Cos(angle), basepoint.Y + distance * Math.Sin(angle), basepoint.Z)
            Return pt
        End Function

        'Retorna el punto medio de una curva2d 
        Public Function Medio(ByVal ca2d As Teigha.Geometry.Curve2d)
            ' The curve is evaluated at parameter 0.5, so the point depends on the curve's
            ' parameter range rather than its length.
            Return ca2d.EvaluatePoint(0.5)
        End Function
        'Retorna el punto medio de una curva3d
        Public Function Medio(ByVal ca3d As Teigha.Geometry.Curve3d)
            Return ca3d.EvaluatePoint(0.5)
        End Function
    End Class
    Public Class Archivos
        ''' <summary>
        ''' The ANSI entry points are used, so text is marshalled in the system code page.
        ''' </summary>
        Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        ' The parameters that take Nothing go as plain LPStr: Mono cannot hand Nothing back from a
        ' string that the DLL may write.
        Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer
        Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

        Function T_Escribir_propiedades(ByRef Archivo As String, ByRef propiedad As String, Optional ByRef clave As String = "", Optional ByRef valor As String = "") As Integer
            ' Escribe una propiedad(Key=Value) en un Archivo de Datos del tipo Ini

            Dim ac As String,
            r As Integer
            ' ".ini" is appended unless the name already ends in it.
            ac = IIf(UCase(Right(Archivo, 4)) = ".INI", Archivo, Archivo + ".ini") ' asigna el nombre del archivo

            ' Si es nula la clave, no se escribe nada
            If clave = "" Then
                ' Leaving early returns 0, the same value the API returns on failure.
                Exit Function
            End If

            ' An empty valor writes "clave=" and keeps the key. Deleting it is done in
            ' T_Eliminar_propiedades.
            r = WritePrivateProfileString(propiedad, clave, valor, ac)

            Return r
        End Function
        Function T_Leer_propiedades(ByRef Archivo As String, Optional ByRef propiedad As String = "", Optional ByRef clave As String = "")
            ' Lee las Claves dentro de las propiedades de nombre recibido o las propiedades dentro del archivo
            ' proveniente de un Archivo de Datos de tipo Ini

            ' Utiliza una función de la api para leer datos en los archivos
            ' ini, cuyo resultado se almacena en un String Array

            Dim ac          As String,
            val             As Integer

            ' Holds at most 2001 items; the array is trimmed to the real count before returning.
            Dim sections(2000) As String,
            sb          As String,
            pos         As Short,
            num_sections As Short

            ' The buffer holds up to 320000 characters, and longer results are cut by the API.
            Const bufsize = 320000
            sb = New String(Chr(0), bufsize + 1)

            If Archivo = "" Or Archivo Is Nothing Then
                Exit Function
            End If

            ' asigna el nombre del archivo
            If UCase(Right(Archivo, 4)) <> ".INI" Then
                ac = Archivo + ".ini"
            Else
                ac = Archivo
            End If

            ' verifica la existencia del archivo
            Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(ac)
            If fi.Exists = True Then
                ' An empty property lists the section names. A property without a key returns the
                ' whole section as "key=value" items. With both given, only the value is returned.
                If propiedad <> "" Then
                    ' La propiedad no es nula
                    If clave <> "" Then
                        ' La clave no es nula
                        val = GetPrivateProfileString(propiedad, clave, "", sb, bufsize, ac)
                    Else
                        ' La clave es nula carga todas las claves separandolas por Chr(0)
                        val = GetPrivateProfileSection(propiedad, sb, bufsize, ac)
                    End If
                Else
                    ' La propiedad es nula
                    val = GetPrivateProfileString(Nothing, Nothing, "", sb, bufsize, ac)
                End If

                ' Traza el recorrido de los string separados por los Chr(0)
                Do
                    ' The API fills the buffer with items ended by Chr(0), and the buffer was
                    ' filled with Chr(0) beforehand. The loop stops at the first empty item, which
                    ' marks the end of the list.
                    pos = InStr(sb, Chr(0))
                    If pos > 1 Then
                        sections(num_sections) = Mid(sb, 1, pos - 1)
                        sb = Mid(sb, pos + 1)
                        num_sections = num_sections + 1
                    End If
                Loop Until pos < 2
                ' When nothing was read (missing key, empty value or empty section), the result is
                ' a one-element array holding Nothing, not an empty array.
                If num_sections = 0 Then
                    num_sections = 1
                End If
                ReDim Preserve sections(num_sections - 1)
                Return sections
            Else
                Return Nothing
            End If
        End Function


        Function T_Eliminar_propiedades(ByRef Archivo As String, ByRef propiedad As String, Optional ByRef clave As String = "") As Integer
            ' Elimina una Propiedad/Clave dentro de un Archivo de Datos o todas las propiedades 
            ' en caso de utilizar valor nulo en el parametro clave
            Dim ac As String,
            r As Integer
            ac = IIf(UCase(Right(Archivo, 4)) = ".INI", Archivo, Archivo + ".ini") ' asigna el nombre del archivo

            If clave <> "" Then  ' si no es nula
                ' Passing Nothing as the value deletes only this key.
                r = WritePrivateProfileString(propiedad, clave, Nothing, ac) ' borra la propiedad
            Else
                ' Passing Nothing as the key deletes the whole section named by propiedad.
                r = WritePrivateProfileString(propiedad, Nothing, Nothing, ac) 'borra la clave
            End If

            Return r
        End Function

    End Class
    Public Class Parametros
        'Esta función devuelve los parametros separados por "+"
        Public Function RetornaParametros() As List(Of String)
            Try
                Dim parametrosDivididos As List(Of String) = Nothing

                ' USERS1 is converted to text before splitting on "+".
                Dim parametros As String = CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("USERS1")) 'Se captura el valor de los parametros ingresados como argumentos

                ' "a+b+c" gives three items. Consecutive "+" give empty items, and text without
                ' "+" gives a single item.
                Dim diviso As String() = parametros.Split("+")

                parametrosDivididos = New List(Of String)
                For Each parametro In diviso
                    parametrosDivididos.Add(parametro)

                Next

                Return parametrosDivididos

            Catch ex As Teigha.Runtime.Exception

                Return Nothing

            End Try

        End Function
        'Esta función devuelve los parametros separados por "+"
        Public Function RetornaParametros(ByVal args As ResultBuffer) As List(Of String)
            Try
                Dim parametrosDivididos As List(Of String) = Nothing

                ' Only the first value of the buffer is read.
                Dim parametros As String = args.AsArray(0).Value 'Se captura el valor de los parametros ingresados como argumentos

                Dim diviso As String() = parametros.Split("+")

                parametrosDivididos = New List(Of String)
                For Each parametro In diviso
                    parametrosDivididos.Add(parametro)

                Next

                Return parametrosDivididos

            Catch ex As Teigha.Runtime.Exception

                Return Nothing

            End Try

        End Function

    End Class

    Public Class AutoCAD

        Public Shared Function InsertBlock(ByVal db As Database, ByVal loName As String, ByVal Path As String, ByVal blkName As String, _
                ByVal insPt As Point3d, Optional ByVal insertar As Boolean = True) As ObjectId
            Dim adoc As Document = Application.DocumentManager.MdiActiveDocument

            ' Create a Blockreference in the layout named loName
            ' which points to the block named blkName

            ' Check to see if the block definition
            ' named blkName exists
            Dim ins As ObjectId = ObjectId.Null
            ' Appending the definition and the reference needs the document lock, held until the
            ' transaction ends.
            Using adoc.LockDocument()
                ' Start the transaction
                Using tr As Transaction = db.TransactionManager.StartTransaction()
                    ' Open the layout dictionary
                    Dim layoutDict As DBDictionary = _
                        TryCast(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), _
                        DBDictionary)
                    With layoutDict
                        ' Layout names match ignoring case. With no matching layout, the
                        ' transaction is never committed and the drawing is unchanged.
                        For Each entry As System.Collections.DictionaryEntry In layoutDict
                            ' Compare the names of the
                            ' layouts, ignoring case
                            If String.Compare(CStr(entry.Key), _
                                loName, True).Equals(0) Then
                                ' We found the layout, so get its btr

                                Dim lay As Layout = _
                                    TryCast(tr.GetObject(CType(entry.Value, _
                                        ObjectId), _
                                        OpenMode.ForWrite), Layout)
                                ' Get the block table (to check on the
                                ' cloned block name later)
                                Dim bt As BlockTable
                                bt = TryCast(tr.GetObject(db.BlockTableId, _
                                        OpenMode.ForRead), BlockTable)
                                ' Open the layout's block table record
                                Dim btr As BlockTableRecord
                                btr = TryCast(tr.GetObject(lay.BlockTableRecordId, _
                                        OpenMode.ForRead), BlockTableRecord)
                                Dim btrId As ObjectId

                                ' This helper runs its own transaction nested in tr on the same
                                ' database.
                                btrId = GetBlockTableRecordId(bt.Id, blkName)


                                ' The drawing is searched as Path + "/" + blkName + ".dwg", so
                                ' "C:\b" and "puerta" give "C:\b/puerta.dwg".
                                If btrId.IsNull Then
                                    ' If not, try to copy it from a drawing
                                    Dim str As String = HostApplicationServices.Current.FindFile( _
                                        Path + "/" + blkName + ".dwg", db, _
                                        Teigha.DatabaseServices.FindFileHint.Default)
                                    If String.IsNullOrEmpty(str) Then
                                        ' Leaving here disposes the transaction without Commit, so
                                        ' nothing opened for write is changed.
                                        Return ObjectId.Null
                                    End If
                                    ' The block table must be writable before db.Insert adds the
                                    ' new definition.
                                    bt.UpgradeOpen()
                                    ' The source database is created empty and with no document,
                                    ' since ReadDwgFile fills it.
                                    Using tdb As New Database(False, True)
                                        tdb.ReadDwgFile(str, System.IO.FileShare.Read, _
                                            True, Nothing)
                                        ' The source drawing becomes a block definition named
                                        ' blkName. False lets Insert alter tdb, which is discarded
                                        ' right after.
                                        db.Insert(blkName, tdb, False)
                                    End Using
                                    ' The id is looked up again because the definition did not
                                    ' exist before Insert.
                                    btrId = GetBlockTableRecordId(bt.Id, blkName)
                                End If
                                ' The block exists, so add an instance
                                ' of it
                                btr.UpgradeOpen()

                                ' With insertar False only the definition is loaded, but the
                                ' transaction is still committed.
                                If insertar = True Then

                                    Dim blkRef As BlockReference
                                    blkRef = New BlockReference(insPt, btrId)

                                    ' Add the block reference to the layout btr
                                    ins = btr.AppendEntity(blkRef)
                                    ' Each new object is registered with the transaction right
                                    ' after being appended.
                                    tr.AddNewlyCreatedDBObject(blkRef, True)
                                    ' Add attributes, if any
                                    Dim blDef As BlockTableRecord = _
                                        TryCast(tr.GetObject(btrId, OpenMode.ForRead), _
                                        BlockTableRecord)
                                    If blDef.HasAttributeDefinitions Then
                                        ' Add the attributes
                                        For Each aId As ObjectId In blDef

                                            Dim ad As AttributeDefinition = _
                                                TryCast(tr.GetObject(aId, _
                                                OpenMode.ForRead), _
                                                AttributeDefinition)
                                            ' Entities in the definition that are not attribute
                                            ' definitions are skipped.
                                            If ad Is Nothing Then
                                                Continue For
                                            End If
                                            Dim ar As New AttributeReference
                                            ' BlockTransform places each attribute relative to the
                                            ' insertion point.
                                            ar.SetAttributeFromBlock(ad, _
                                                   blkRef.BlockTransform)
                                            blkRef.AttributeCollection. _
                                                AppendAttribute(ar)
                                            tr.AddNewlyCreatedDBObject(ar, True)
                                        Next

                                    End If
                                End If

                                tr.Commit()
                            End If
                        Next
                    End With
                End Using
            End Using
            Return ins
        End Function
        ''' <summary>
        ''' Returns ObjectId.Null when the block table has no record named blkName.
        ''' </summary>
        Private Shared Function GetBlockTableRecordId( _
            ByVal btId As ObjectId, ByVal blkName As String) As ObjectId
            ' Check to see if the block definition
            ' named blkName has already been copied to
            ' the current drawing. If it has, return
            ' the id of its block table record
            Dim btrId As ObjectId = ObjectId.Null
            ' Start a transaction
            Using tr As Transaction = _
                btId.Database.TransactionManager.StartTransaction()

                ' Open the block table
                Dim bt As SymbolTable = _
                    DirectCast(tr.GetObject(btId, OpenMode.ForRead), SymbolTable)
                ' Check to see whether our block is already loaded
                If bt.Has(blkName) Then

                    ' It is loaded, but we need to see if it's a copy
                    ' of our guaranteed original
                    ' First, get the btr of our pristine original
                    btrId = bt.Item(blkName)
                    ' If it's not erased the original is still there
                    If btrId.IsErased = False Then
                        Return btrId
                    End If

                    ' The original is erased, so find its copy in the drawing
                    For Each btr As ObjectId In bt
                        ' If it's not erased and has the same name, then
                        If btr.IsErased = False Then

                            ' it's a copy, so set the btrId appropriately and exit
                            Dim sytr As SymbolTableRecord = _
                                tr.GetObject(btr, OpenMode.ForRead)
                            ' The name match ignores case, and only records not erased count.
                            If String.Compare(sytr.Name, blkName, True) = 0 Then

                                btrId = btr
                                Exit For
                            End If
                        End If
                    Next
                End If
            End Using
            Return btrId
        End Function
        Public Function ColorToString(ByVal elcolor As Color) As String
            Dim Color As String = ""
            ' ByAci and true colours produce "R,G,B", for example ACI 1 gives "255,0,0". Any other
            ' colour method returns "".
            Select Case elcolor.ColorMethod
                Case ColorMethod.ByAci, ColorMethod.ByColor
                    Color = elcolor.ColorValue.R & "," & elcolor.ColorValue.G & "," & elcolor.ColorValue.B
                    Exit Select

            End Select
            Return Color
        End Function
        Public Function GetLayers() As List(Of String)
            Dim preList As List(Of String) = New List(Of String)
            Dim adoc As Document = Application.DocumentManager.MdiActiveDocument

            Dim pTrans As Transaction = adoc.Database.TransactionManager.StartTransaction()
            ' ObjectId.GetObject needs an open top transaction, which pTrans provides.
            Dim lyrTbl As LayerTable = DirectCast(
            adoc.Database.LayerTableId.GetObject(OpenMode.ForRead), LayerTable)

            Dim enumerador As SymbolTableEnumerator = lyrTbl.GetEnumerator()
            While enumerador.MoveNext()
                Dim lyrTblRcd As LayerTableRecord = DirectCast(
                enumerador.Current.GetObject(OpenMode.ForRead), LayerTableRecord)
                preList.Add(lyrTblRcd.Name)
            End While

            ' Disposing without Commit aborts the transaction, which leaves nothing changed since
            ' every object was opened for read.
            pTrans.Dispose()

            Return preList

        End Function
        Public Function GetViewport() As ViewportTableRecord
            Dim elport As ViewportTableRecord = Nothing
            Dim adoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim trviewports As Transaction = adoc.Database.TransactionManager.StartTransaction

            Dim vtViewports As ViewportTable = trviewports.GetObject(adoc.Database.ViewportTableId, OpenMode.ForRead)

            ' "*Active" names the viewport record of the current model-space view.
            Dim ptrVpTabRcd As ObjectId = vtViewports.Item("*Active")
            If (Not ptrVpTabRcd.IsNull) Then
                ' A copy, since the record itself is closed when the transaction ends.
                elport = trviewports.GetObject(ptrVpTabRcd, OpenMode.ForRead).Clone()

            End If
            trviewports.Commit()
            trviewports.Dispose()
            Return elport
        End Function
        Public Function TraduzcoColor(ByVal elColor As GradientColor) As String
            Dim resul As String = Nothing
            Dim rgbColor As Color = elColor.Color
            ' The output has the same "R,G,B" form that the string overload reads back.
            resul = rgbColor.Red.ToString & "," & rgbColor.Green.ToString & "," & rgbColor.Blue.ToString
            Return resul
        End Function
        Public Function TraduzcoColor(ByVal elcolor As String) As Color
            Dim nuevoColor As Color = New Color

            If elcolor.Contains(",") Then
                ' Text with commas is read as "R,G,B", so "255,128,0" becomes that true colour.
                ' Each part is converted to a byte, so fewer than three parts or a value outside 0
                ' to 255 throws.
                Dim numeros As Array = elcolor.Split(",")
                nuevoColor = Color.FromRgb(numeros(0), numeros(1), numeros(2))

            Else
                ' Text without commas is taken as an ACI index. The next line turns it into its
                ' RGB equivalent, so "1" yields RGB 255,0,0 and the result is never ByAci.
                nuevoColor = Color.FromColorIndex(ColorMethod.ByAci, CInt(elcolor))
                nuevoColor = Color.FromRgb(nuevoColor.ColorValue.R, nuevoColor.ColorValue.G, nuevoColor.ColorValue.B)
            End If
            Return nuevoColor
        End Function
    End Class
End Class
