<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test here works against shared host state such as the active document and the USERS1 system
''' variable, which the assembly-level attribute keeps from running in parallel.
''' </summary>
Public Class UtilidadesPruebas
    ' A drawing in the host's text form, opened as the active document.
    Friend Shared Function Abrir(ParamArray lineas As String()) As Database
        ' GetTempFileName creates a unique empty file, so the lines written next are all the
        ' opened drawing contains.
        Dim ruta As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(ruta, lineas)
        Bricscad.Anfitrion.Abrir(ruta)
        ' The database is read after the host opens the file, so it belongs to the newly active
        ' document.
        Return Application.DocumentManager.MdiActiveDocument.Database
    End Function

    <Fact>
    Public Sub AnguloEnElMundoYEnElSCP()
        Dim geometria As New UtilidadesNET.Geometria
        ' Only X and Y count: from (1,1) to (1,3) the angle is pi/2, whatever the Z values.
        Assert.Equal(Math.PI / 2, geometria.Angle(New Point3d(1, 1, 5), New Point3d(1, 3, 0)), 9)
        ' Angles fall in the range from 0 to 2pi, so the direction (1,-1) gives 7pi/4 rather than
        ' -pi/4.
        Assert.Equal(7 * Math.PI / 4, geometria.Angle(New Point3d(0, 0, 0), New Point3d(1, -1, 0)), 9)
        ' The UCS turned a quarter turn: its X axis is the world's Y.
        Dim editor As New Bricscad.EditorInput.Editor With {.CurrentUserCoordinateSystem = New Matrix3d(New CoordinateSystem3d(New Point3d(5, 5, 0), New Vector3d(0, 1, 0), New Vector3d(-1, 0, 0)))}
        ' Passing the editor measures in its UCS, so the world direction (0,2) lies along the UCS
        ' X axis and gives 0.
        Assert.Equal(0, geometria.Angle(New Point3d(0, 0, 0), New Point3d(0, 2, 0), editor), 9)
        Assert.Equal(3 * Math.PI / 2, geometria.Angle(New Point3d(0, 0, 0), New Point3d(1, 0, 0), editor), 9)
    End Sub

    <Fact>
    Public Sub PolarYMedio()
        Dim geometria As New UtilidadesNET.Geometria
        ' Moving 5 units at pi/2 from (1,2,3) adds 5 to Y only, giving (1,7,3) with Z compared
        ' exactly.
        Dim p As Point3d = geometria.Polar(New Point3d(1, 2, 3), Math.PI / 2, 5)
        Assert.Equal(1, p.X, 9)
        Assert.Equal(7, p.Y, 9)
        Assert.Equal(3, p.Z)
        Dim m2 As Point2d = geometria.Medio(New LineSegment2d(New Point2d(0, 0), New Point2d(4, 2)))
        Assert.Equal(New Point2d(2, 1), m2)
        Assert.Equal(New Point3d(1, 2, 3), geometria.Medio(New LineSegment3d(New Point3d(0, 0, 0), New Point3d(2, 4, 6))))
    End Sub

    <Fact>
    Public Sub Colores()
        Dim autocad As New UtilidadesNET.AutoCAD
        ' An "R,G,B" string becomes a true colour, and reading it back through a GradientColor
        ' gives the same text.
        Dim naranja As Color = autocad.TraduzcoColor("255,128,0")
        Assert.Equal(ColorMethod.ByColor, naranja.ColorMethod)
        Assert.Equal("255,128,0", autocad.TraduzcoColor(New GradientColor With {.Color = naranja}))
        ' An ACI index comes back as its true colour, which ColorToString writes as R,G,B.
        Dim rojo As Color = autocad.TraduzcoColor("1")
        Assert.Equal(ColorMethod.ByColor, rojo.ColorMethod)
        Assert.Equal(System.Drawing.Color.FromArgb(255, 0, 0), rojo.ColorValue)
        Assert.Equal("255,0,0", autocad.ColorToString(rojo))
        ' ACI index 5 is written as pure blue.
        Assert.Equal("0,0,255", autocad.ColorToString(Color.FromColorIndex(ColorMethod.ByAci, 5)))
    End Sub

    <Fact>
    Public Sub Parametros()
        Dim parametros As New UtilidadesNET.Parametros
        Application.SetSystemVariable("USERS1", "a+b+c")
        Assert.Equal({"a", "b", "c"}, parametros.RetornaParametros())
        ' The text is split at each "+", so "++" leaves an empty item between b and c.
        Assert.Equal({"a", "b", "", "c"}, parametros.RetornaParametros(New ResultBuffer(New TypedValue(LispDataType.Text, "a+b++c"))))
    End Sub

    <Fact>
    Public Sub CapasYVentana()
        Abrir("LAYER Muros", "LAYER Puertas")
        Dim autocad As New UtilidadesNET.AutoCAD
        ' Layer 0 comes first, then the new layers in the order the drawing creates them.
        Assert.Equal({"0", "Muros", "Puertas"}, autocad.GetLayers())
        Assert.Equal("*Active", autocad.GetViewport().Name)
    End Sub
End Class

Public Class ArchivosPruebas
    <Fact>
    Public Sub EscribeLeeYEliminaPropiedades()
        Dim archivos As New UtilidadesNET.Archivos
        Dim ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        ' Each read returns an array of strings; the lambda only casts it.
        Dim leer = Function(propiedad As String, clave As String) CType(archivos.T_Leer_propiedades(ruta, propiedad, clave), String())
        archivos.T_Escribir_propiedades(ruta, "General", "Nombre", "Casa")
        archivos.T_Escribir_propiedades(ruta, "Colores", "Fondo", "6")
        archivos.T_Escribir_propiedades(ruta, "General", "Planta", "2")
        ' Writing an existing key replaces its value in place, so Nombre stays ahead of Planta.
        archivos.T_Escribir_propiedades(ruta, "General", "Nombre", "Piso")
        ' Section and key names match regardless of case.
        Assert.Equal({"Piso"}, leer("GENERAL", "nombre"))
        ' An empty key lists the section as Key=Value lines.
        Assert.Equal({"Nombre=Piso", "Planta=2"}, leer("General", ""))
        ' An empty section lists section names in the order they were first written.
        Assert.Equal({"General", "Colores"}, leer("", ""))
        ' A missing key yields one Nothing item rather than an empty array.
        Assert.Equal(New String() {Nothing}, leer("General", "Falta"))
        ' A name that already ends in .ini names the same file; a short one reads nothing.
        archivos.T_Escribir_propiedades(ruta & ".ini", "Colores", "Fondo", "7")
        Assert.Equal({"7"}, CType(archivos.T_Leer_propiedades(ruta & ".ini", "Colores", "Fondo"), String()))
        Assert.Null(archivos.T_Leer_propiedades("abc"))
        archivos.T_Eliminar_propiedades(ruta, "General", "Nombre")
        Assert.Equal({"Planta=2"}, leer("General", ""))
        ' Removing a section without a key drops it and all its keys from the file.
        archivos.T_Eliminar_propiedades(ruta & ".ini", "General")
        Assert.Equal({"Colores"}, leer("", ""))
        Assert.Equal({"[Colores]", "Fondo=7"}, IO.File.ReadAllLines(ruta & ".ini"))
    End Sub
End Class
