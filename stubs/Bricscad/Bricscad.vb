' Stand-in for the CAD program: its managed API (Bricscad.*) and the host, a console program.
' mono Bricscad.exe plugin.dll [drawing] loads the plug-in as NETLOAD would, opens the drawing as
' the active document, then reads LISP calls from standard input, one a line, and prints each result.
Imports System.Reflection
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

Namespace Bricscad.ApplicationServices
    Public Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
        Private Shared ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"USERS1", ""}}
        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            Return Variables(name)
        End Function
        Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
            Variables(name) = value
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Database As Database
        Public ReadOnly Editor As New EditorInput.Editor
        Public Sub New(ByVal database As Database)
            Me.Database = database
        End Sub
        Public Function LockDocument() As IDisposable
            ' Locks nothing, because the returned object's Dispose is empty. In the CAD program,
            ' the document stays locked until the lock is disposed.
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Class Editor
        ' The world coordinate system until it is set.
        Public Property CurrentUserCoordinateSystem As New Teigha.Geometry.Matrix3d(New Teigha.Geometry.CoordinateSystem3d(New Teigha.Geometry.Point3d(0, 0, 0), New Teigha.Geometry.Vector3d(1, 0, 0), New Teigha.Geometry.Vector3d(0, 1, 0)))
    End Class
End Namespace

Namespace Bricscad
    Public Module Anfitrion
        Private ReadOnly Funciones As New Dictionary(Of String, Func(Of ResultBuffer, Object))(StringComparer.OrdinalIgnoreCase)

        ' Opens the drawing, or a new one, as the active document.
        Public Sub Abrir(ByVal dibujo As String)
            Dim db As New Database(True, False)
            If dibujo IsNot Nothing Then db.ReadDwgFile(dibujo, IO.FileShare.Read, True, Nothing)
            ApplicationServices.Application.DocumentManager.MdiActiveDocument = New ApplicationServices.Document(db)
        End Sub

        Public Sub Main(ByVal args As String())
            Abrir(If(args.Length > 1, args(1), Nothing))
            ' One instance of each class that holds LispFunction methods, as the CAD program makes.
            For Each clase As Type In Assembly.LoadFrom(args(0)).GetTypes()
                Dim instancia As Object = Nothing
                For Each metodo As MethodInfo In clase.GetMethods()
                    Dim atributo As LispFunctionAttribute = metodo.GetCustomAttribute(Of LispFunctionAttribute)()
                    If atributo Is Nothing Then Continue For
                    If instancia Is Nothing AndAlso Not metodo.IsStatic Then instancia = Activator.CreateInstance(clase)
                    Dim objeto As Object = instancia, m As MethodInfo = metodo
                    Funciones(atributo.Name) = Function(rb) m.Invoke(objeto, {rb})
                Next
            Next
            Dim linea As String = Console.ReadLine()
            While linea IsNot Nothing
                If linea.Trim() <> "" Then
                    Try
                        Console.WriteLine(Imprimir(Evaluar(linea, 0)))
                    Catch ex As System.Exception
                        Console.WriteLine("; error: " & If(ex.InnerException, ex).Message)
                    End Try
                End If
                linea = Console.ReadLine()
            End While
        End Sub

        ' Reads one expression at i: a string, a number, a quoted point list or a call.
        Private Function Evaluar(ByVal s As String, ByRef i As Integer) As TypedValue
            While s(i) = " "c
                i += 1
            End While
            Select Case s(i)
                Case """"c
                    Dim texto As New Text.StringBuilder
                    i += 1
                    While s(i) <> """"c
                        If s(i) = "\"c Then i += 1
                        texto.Append(s(i))
                        i += 1
                    End While
                    i += 1
                    Return New TypedValue(LispDataType.Text, texto.ToString())
                Case "'"c, "("c
                    Dim cita As Boolean = s(i) = "'"c
                    i += If(cita, 2, 1)
                    Dim nombre As String = If(cita, "", Atomo(s, i))
                    Dim valores As New List(Of TypedValue)
                    While s(i) <> ")"c
                        If s(i) = " "c Then i += 1 Else valores.Add(Evaluar(s, i))
                    End While
                    i += 1
                    If cita Then
                        ' A quoted list always becomes a 3D point, and a 0 is appended for Z. For
                        ' example, '(1 2) gives Point3d(1, 2, 0), and '(1 2 3) uses only its first
                        ' three numbers. Real LISP keeps a quoted list as a list.
                        Dim c As Double() = valores.Select(Function(v) CDbl(v.Value)).Concat({0.0}).ToArray()
                        Return New TypedValue(LispDataType.Point3d, New Teigha.Geometry.Point3d(c(0), c(1), c(2)))
                    End If
                    If nombre = "vlax-ename->vla-object" Then
                        Return New TypedValue(LispDataType.VlaObject, CType(valores(0).Value, ObjectId).GetObject(OpenMode.ForRead))
                    End If
                    Dim rb As ResultBuffer = TryCast(Funciones(nombre)(New ResultBuffer(valores.ToArray())), ResultBuffer)
                    ' A function that returns no ResultBuffer, or an empty one, prints nil. Only
                    ' the first value of a longer buffer is kept, whereas LISP turns a buffer of
                    ' several values into a list.
                    If rb Is Nothing OrElse rb.AsArray().Length = 0 Then Return New TypedValue(LispDataType.Nil, False)
                    Return rb.AsArray()(0)
                Case Else
                    Dim atom As String = Atomo(s, i)
                    Dim entero As Integer
                    If String.Equals(atom, "nil", StringComparison.OrdinalIgnoreCase) Then Return New TypedValue(LispDataType.Nil, Nothing)
                    If Integer.TryParse(atom, entero) Then Return New TypedValue(LispDataType.Int32, entero)
                    Return New TypedValue(LispDataType.Double, Double.Parse(atom, Globalization.CultureInfo.InvariantCulture))
            End Select
        End Function

        Private Function Atomo(ByVal s As String, ByRef i As Integer) As String
            Dim inicio As Integer = i
            While i < s.Length AndAlso s(i) <> " "c AndAlso s(i) <> ")"c
                i += 1
            End While
            Return s.Substring(inicio, i - inicio)
        End Function

        ' The result in LISP form.
        Private Function Imprimir(ByVal valor As TypedValue) As String
            Select Case valor.TypeCode
                Case LispDataType.T_atom
                    Return "T"
                Case LispDataType.Text
                    If valor.Value IsNot Nothing Then Return """" & valor.Value.ToString().Replace("\", "\\").Replace("""", "\""") & """"
                Case LispDataType.ObjectId
                    If Not CType(valor.Value, ObjectId).IsNull Then Return "<Entity name: " & valor.Value.ToString() & ">"
                Case LispDataType.Nil
                Case Else
                    If valor.Value IsNot Nothing Then Return Convert.ToString(valor.Value, Globalization.CultureInfo.InvariantCulture)
            End Select
            Return "nil"
        End Function
    End Module
End Namespace
