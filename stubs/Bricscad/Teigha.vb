' Stand-in for the CAD program's managed API (Teigha.*): only the members that the plug-in calls.
' A drawing is read as plain text, one item a line (LAYOUT name, LAYER name, ATTDEF tag text);
' objects live in memory, and open modes and undo are not modelled.
Namespace Teigha.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Enum LispDataType
        Nil
        T_atom
        Text
        ObjectId
        Int32
        [Double]
        Point3d
        VlaObject
    End Enum

    Public Class Exception
        Inherits System.Exception
    End Class
End Namespace

Namespace Teigha.DatabaseServices
    Public Class ResultBuffer
        Private ReadOnly valores As TypedValue()
        Public Sub New(ByVal ParamArray values As TypedValue())
            valores = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return valores
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As Integer, Value As Object
        Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum FindFileHint
        [Default]
    End Enum

    Public Structure ObjectId
        Public Shared ReadOnly Null As ObjectId
        Friend Obj As DBObject
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        ' Nothing is ever erased here.
        Public ReadOnly Property IsErased As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Obj.Db
            End Get
        End Property
        ''' <summary>
        ''' Ignores the mode and needs no open transaction. The real ObjectId.GetObject works only
        ''' inside a top transaction and throws otherwise.
        ''' </summary>
        Public Function GetObject(ByVal mode As OpenMode) As DBObject
            Return Obj
        End Function
        Public Overrides Function ToString() As String
            Return If(Obj Is Nothing, "0", CStr(Obj.Handle))
        End Function
    End Structure

    Public Class DBObject
        Friend Db As Database, Handle As Long
        Friend ReadOnly Items As New List(Of ObjectId)
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId With {.Obj = Me})
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public Sub UpgradeOpen()
        End Sub
        ' A copy that belongs to no database.
        Public Function Clone() As Object
            Dim copia As DBObject = MemberwiseClone()
            copia.Db = Nothing
            Return copia
        End Function
        ' Makes o an object of this one's database and one of its items.
        Friend Function Append(ByVal o As DBObject) As ObjectId
            Items.Add(Db.Register(o))
            Return o.ObjectId
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ultimo As Long
        Public ReadOnly TransactionManager As New TransactionManager
        Public ReadOnly BlockTableId, LayerTableId, ViewportTableId, LayoutDictionaryId As ObjectId

        ' Every new database holds model space, the layout Model, layer 0 and the viewport *Active.
        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            ' Both arguments are ignored, and the default tables and records are always built. The
            ' real constructor, given False for buildDefaultDrawing, makes an empty database that
            ' is meant to be filled by ReadDwgFile.
            BlockTableId = Register(New BlockTable)
            LayerTableId = Register(New LayerTable)
            ViewportTableId = Register(New ViewportTable)
            LayoutDictionaryId = Register(New DBDictionary)
            AgregarLayout("Model", "*Model_Space")
            LayerTableId.Obj.Append(New LayerTableRecord With {.Name = "0"})
            ViewportTableId.Obj.Append(New ViewportTableRecord With {.Name = "*Active"})
        End Sub

        Friend Function Register(ByVal o As DBObject) As ObjectId
            ultimo += 1
            o.Db = Me
            o.Handle = ultimo
            Return o.ObjectId
        End Function

        Private Sub AgregarLayout(ByVal nombre As String, ByVal bloque As String)
            Dim btrId As ObjectId = BlockTableId.Obj.Append(New BlockTableRecord With {.Name = bloque})
            CType(LayoutDictionaryId.Obj, DBDictionary).Entries(nombre) = Register(New Layout With {.BlockTableRecordId = btrId})
        End Sub

        Friend ReadOnly Property ModelSpace As DBObject
            Get
                Return BlockTableId.Obj.Items(0).Obj
            End Get
        End Property

        Public Sub ReadDwgFile(ByVal fileName As String, ByVal mode As IO.FileShare, ByVal allowCPConversion As Boolean, ByVal password As String)
            For Each linea As String In IO.File.ReadAllLines(fileName)
                Dim partes As String() = linea.Split({" "c}, 3)
                Select Case partes(0)
                    Case "LAYOUT"
                        AgregarLayout(partes(1), "*" & partes(1))
                    Case "LAYER"
                        LayerTableId.Obj.Append(New LayerTableRecord With {.Name = partes(1)})
                    Case "ATTDEF"
                        ModelSpace.Append(New AttributeDefinition With {.Tag = partes(1), .TextString = partes(2)})
                End Select
            Next
        End Sub

        ' The source's model space becomes the block definition blockName; its objects move here.
        Public Function Insert(ByVal blockName As String, ByVal dataBase As Database, ByVal preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored, and no existing definition named blockName is
            ' looked up, so each call appends a new record. The source's entities themselves, not
            ' copies, are re-registered here with new handles, whereas the real Insert copies them
            ' and redefines a block that already has the name.
            Dim btr As New BlockTableRecord With {.Name = blockName}
            Dim btrId As ObjectId = BlockTableId.Obj.Append(btr)
            For Each id As ObjectId In dataBase.ModelSpace.Items
                btr.Append(id.Obj)
            Next
            Return btrId
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Return id.Obj
        End Function
        ''' <summary>
        ''' Does nothing, so leaving out this call changes nothing here. A real transaction needs it
        ''' to take charge of a newly appended object.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Friend ReadOnly Entries As New Hashtable
        ' Gives a DictionaryEntry of name and ObjectId for each entry.
        Public Function GetEnumerator() As IEnumerator
            Return Entries.GetEnumerator()
        End Function
    End Class

    Public Class Layout
        Inherits DBObject
        Public BlockTableRecordId As ObjectId
    End Class

    Public Class SymbolTable
        Inherits DBObject
        ' ObjectId.Null when no record has that name; names match ignoring case.
        Public Function Item(ByVal name As String) As ObjectId
            ' The real table's indexer throws for a name it does not hold, instead of giving Null.
            Return Items.Find(Function(i) String.Compare(CType(i.Obj, SymbolTableRecord).Name, name, True) = 0)
        End Function
        Public Function Has(ByVal name As String) As Boolean
            Return Not Item(name).IsNull
        End Function
        Public Function GetEnumerator() As SymbolTableEnumerator
            Return New SymbolTableEnumerator With {.Recorrido = Items.GetEnumerator()}
        End Function
    End Class

    Public Class SymbolTableEnumerator
        Friend Recorrido As List(Of ObjectId).Enumerator
        Public Function MoveNext() As Boolean
            Return Recorrido.MoveNext()
        End Function
        Public ReadOnly Property Current As ObjectId
            Get
                Return Recorrido.Current
            End Get
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class ViewportTable
        Inherits SymbolTable
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Name As String
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class ViewportTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Function AppendEntity(ByVal entity As DBObject) As ObjectId
            Return Append(entity)
        End Function
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Items.Exists(Function(i) TypeOf i.Obj Is AttributeDefinition)
            End Get
        End Property
        Public Function GetEnumerator() As List(Of ObjectId).Enumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits DBObject
        Public ReadOnly Position As Teigha.Geometry.Point3d
        Public ReadOnly AttributeCollection As New AttributeCollection With {.Owner = Me}
        ''' <summary>
        ''' blockTableRecord is not kept, so the reference has no link to its definition. In the
        ''' real BlockReference, the BlockTableRecord property gives that id back.
        ''' </summary>
        Public Sub New(ByVal position As Teigha.Geometry.Point3d, ByVal blockTableRecord As ObjectId)
            Me.Position = position
        End Sub
        ' The block's own axes, moved to the insertion point.
        Public ReadOnly Property BlockTransform As Teigha.Geometry.Matrix3d
            Get
                Return New Teigha.Geometry.Matrix3d(New Teigha.Geometry.CoordinateSystem3d(Position, New Teigha.Geometry.Vector3d(1, 0, 0), New Teigha.Geometry.Vector3d(0, 1, 0)))
            End Get
        End Property
    End Class

    Public Class AttributeCollection
        Inherits List(Of ObjectId)
        Friend Owner As DBObject
        Public Function AppendAttribute(ByVal attributeReference As AttributeReference) As ObjectId
            Add(Owner.Db.Register(attributeReference))
            Return attributeReference.ObjectId
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits DBObject
        Public Tag, TextString As String
    End Class

    Public Class AttributeReference
        Inherits DBObject
        Public Tag, TextString As String
        ''' <summary>
        ''' Only the tag and text are copied, and blockTransform is ignored, so no position, height
        ''' or rotation is set. The real call places the attribute by transforming the definition's
        ''' geometry.
        ''' </summary>
        Public Sub SetAttributeFromBlock(ByVal attDef As AttributeDefinition, ByVal blockTransform As Teigha.Geometry.Matrix3d)
            Tag = attDef.Tag
            TextString = attDef.TextString
        End Sub
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Current As New HostApplicationServices
        ' The path when the file exists, else an empty text.
        Public Function FindFile(ByVal fileName As String, ByVal database As Database, ByVal hint As FindFileHint) As String
            ' Checks only the name as given, with a relative name resolved against the current
            ' folder. It does not search the support paths that the real FindFile searches.
            Return If(IO.File.Exists(fileName), fileName, "")
        End Function
    End Class
End Namespace

Namespace Teigha.Geometry
    Public Structure Point2d
        Public ReadOnly X, Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared Operator -(ByVal a As Point3d, ByVal b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    Public Structure Vector2d
        Public ReadOnly X, Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        ' From the X axis, counterclockwise, in [0, 2π).
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(Y, X)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
    End Structure

    Public Structure Vector3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Function DotProduct(ByVal v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(ByVal v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        ' The angle of the vector's projection on the plane, from the plane's X axis around its normal.
        Public Function AngleOnPlane(ByVal plane As Plane) As Double
            Dim ejeY As Vector3d = plane.Xaxis.CrossProduct(plane.Yaxis).CrossProduct(plane.Xaxis)
            Return New Vector2d(DotProduct(plane.Xaxis) / Math.Sqrt(plane.Xaxis.DotProduct(plane.Xaxis)), DotProduct(ejeY) / Math.Sqrt(ejeY.DotProduct(ejeY))).Angle
        End Function
    End Structure

    Public Class Plane
        Public ReadOnly Xaxis, Yaxis As Vector3d
        Public Sub New(ByVal origin As Point3d, ByVal xAxis As Vector3d, ByVal yAxis As Vector3d)
            Me.Xaxis = xAxis
            Me.Yaxis = yAxis
        End Sub
    End Class

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d, Xaxis, Yaxis As Vector3d
        Public Sub New(ByVal origin As Point3d, ByVal xAxis As Vector3d, ByVal yAxis As Vector3d)
            Me.Origin = origin
            Me.Xaxis = xAxis
            Me.Yaxis = yAxis
        End Sub
    End Structure

    ' Only a coordinate system: a matrix here is the system that it maps the world onto.
    Public Structure Matrix3d
        Public ReadOnly CoordinateSystem3d As CoordinateSystem3d
        Public Sub New(ByVal coordinateSystem As CoordinateSystem3d)
            CoordinateSystem3d = coordinateSystem
        End Sub
    End Structure

    Public MustInherit Class Curve2d
        Public MustOverride Function EvaluatePoint(ByVal parameter As Double) As Point2d
    End Class

    Public MustInherit Class Curve3d
        Public MustOverride Function EvaluatePoint(ByVal parameter As Double) As Point3d
    End Class

    ' Parameter 0 at the start point, 1 at the end point.
    Public Class LineSegment2d
        Inherits Curve2d
        Private ReadOnly inicio, fin As Point2d
        Public Sub New(ByVal startPoint As Point2d, ByVal endPoint As Point2d)
            inicio = startPoint
            fin = endPoint
        End Sub
        Public Overrides Function EvaluatePoint(ByVal parameter As Double) As Point2d
            Return New Point2d(inicio.X + parameter * (fin.X - inicio.X), inicio.Y + parameter * (fin.Y - inicio.Y))
        End Function
    End Class

    Public Class LineSegment3d
        Inherits Curve3d
        Private ReadOnly inicio, fin As Point3d
        Public Sub New(ByVal startPoint As Point3d, ByVal endPoint As Point3d)
            inicio = startPoint
            fin = endPoint
        End Sub
        Public Overrides Function EvaluatePoint(ByVal parameter As Double) As Point3d
            Return New Point3d(inicio.X + parameter * (fin.X - inicio.X), inicio.Y + parameter * (fin.Y - inicio.Y), inicio.Z + parameter * (fin.Z - inicio.Z))
        End Function
    End Class
End Namespace

Namespace Teigha.Colors
    Public Enum ColorMethod
        ByAci
        ByColor
    End Enum

    Public Class Color
        ' ACI 0 to 9: by block, red, yellow, green, cyan, blue, magenta, white, dark grey, light grey.
        Private Shared ReadOnly Paleta As Integer() = {&H0, &HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF, &H808080, &HC0C0C0}
        Public Property ColorMethod As ColorMethod = ColorMethod.ByColor
        Public Property ColorValue As System.Drawing.Color = System.Drawing.Color.Black
        Public ReadOnly Property Red As Byte
            Get
                Return ColorValue.R
            End Get
        End Property
        Public ReadOnly Property Green As Byte
            Get
                Return ColorValue.G
            End Get
        End Property
        Public ReadOnly Property Blue As Byte
            Get
                Return ColorValue.B
            End Get
        End Property
        Public Shared Function FromRgb(ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte) As Color
            Return New Color With {.ColorValue = System.Drawing.Color.FromArgb(red, green, blue)}
        End Function
        Public Shared Function FromColorIndex(ByVal colorMethod As ColorMethod, ByVal colorIndex As Short) As Color
            ' Only indices 0 to 9 are in Paleta, so any other index throws
            ' IndexOutOfRangeException, while real color indices go up to 256.
            Return New Color With {.ColorMethod = colorMethod, .ColorValue = System.Drawing.Color.FromArgb(&HFF000000 Or Paleta(colorIndex))}
        End Function
    End Class

    Public Class GradientColor
        Public Property Color As Color
    End Class
End Namespace
