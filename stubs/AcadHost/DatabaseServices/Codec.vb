' Stand-in for the CAD host (AutoCAD .NET API): drawing file format and object copying of the in-memory database. Not the real product.
'
' DRAWING TEXT FORMAT (written under the .dwg names the callers use), UTF-8, one record per line:
'   line 1:   ACADHOSTDWG 1
'   line 2:   DATABASE <field>=<value> ...          (table handles, next handle, current layer, ...)
'   then:     <TypeName> <field>=<value> ...        one line per database object (entities, tables, records,
'                                                   dictionaries, xrecords, layouts ...), fields include
'                                                   _handle (the handle as l<decimal>), _ownerId and _xdata.
' Type names are short (Polyline, Point3d, Color) where unique, else full .NET names. Fields left out keep
' their defaults, so a hand-written file may hold just a few lines: a file without tables gets the default
' tables, and entities without an owner (or whose block does not list them) go into that block / model space:
'   ACADHOSTDWG 1
'   DATABASE
'   Circle _handle=l100 _c=cPoint3d:_X=d0,_Y=d0,_Z=d0 _r=d1.5 _layer=s0
' A dynamic block lists its parameters on its BlockTableRecord line, e.g. (values escaped once more inside the list):
'   _dynDefs=LcDynamicBlockReferenceProperty:_name%3DsSichtbarkeit%2C_value%3DsA%2C_allowed%3DLsA%252CsB
' A <value> is one token without blanks:
'   ~ Nothing | s<escaped text> | b0/b1 | d<double> | i<Integer> | h<Short> | l<Long> | y<Byte> | e<enum number>
'   o<handle hex> (ObjectId, 0 = Null) | x<hex bytes> | t<ISO date> | p<.NET type>:<value> (other numbers)
'   L<item>,<item>,... (list/array, items escaped)
'   c<TypeName>:<field>=<escaped value>,...   (structure or class, e.g. Point3d, Color, TypedValue, vertices)
' "escaped" = % blank , = and line breaks written as %XX, so nested values never contain blanks, commas or '='.
Imports System.Reflection
Imports System.Globalization

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Marks fields that are not written to files, snapshots or copies.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Friend NotInheritable Class TransientAttribute
        Inherits Attribute
    End Class

    Friend Module AcErrors
        ''' <summary>The host exception for an AutoCAD error name (e.g. "WasErased"); names without their own status use a close one.</summary>
        Friend Function AcErr(name As String) As Autodesk.AutoCAD.Runtime.Exception
            Dim st As Autodesk.AutoCAD.Runtime.ErrorStatus
            If Not [Enum].TryParse(name, st) Then
                Select Case name
                    Case "UnknownHandle" : st = Autodesk.AutoCAD.Runtime.ErrorStatus.KeyNotFound
                    Case "DwgNeedsRecovery" : st = Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidDwgVersion
                    Case "AlreadyInDb", "DegenerateGeometry" : st = Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput
                    Case Else : st = Autodesk.AutoCAD.Runtime.ErrorStatus.NotApplicable
                End Select
            End If
            Return New Autodesk.AutoCAD.Runtime.Exception(st, "e" & name)
        End Function
    End Module

    Friend NotInheritable Class Codec
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly FieldCache As New Dictionary(Of Type, FieldInfo())

        ''' <summary>Decoding context: target database and handle map (source handle -> target handle).</summary>
        Friend Class Ctx
            Public Db As Database
            Public SameDb As Boolean = True
            Public Map As Dictionary(Of Long, Long)
        End Class

        Friend Shared Function Fields(t As Type) As FieldInfo()
            SyncLock FieldCache
                Dim r As FieldInfo() = Nothing
                If FieldCache.TryGetValue(t, r) Then Return r
                Dim lst As New List(Of FieldInfo), chain As New List(Of Type)
                Dim tt = t
                While tt IsNot Nothing AndAlso tt IsNot GetType(Object) AndAlso tt IsNot GetType(ValueType)
                    chain.Insert(0, tt) : tt = tt.BaseType
                End While
                For Each c In chain
                    For Each f In c.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                        If f.IsDefined(GetType(TransientAttribute), False) Then Continue For
                        If GetType([Delegate]).IsAssignableFrom(f.FieldType) Then Continue For
                        lst.Add(f)
                    Next
                Next
                r = lst.ToArray
                FieldCache(t) = r
                Return r
            End SyncLock
        End Function

        Private Shared ReadOnly Spaces As String() = {"Autodesk.AutoCAD.DatabaseServices.", "Autodesk.AutoCAD.Geometry.", "Autodesk.AutoCAD.Colors.", "Autodesk.AutoCAD.GraphicsInterface.", ""}
        ''' <summary>A type by its full name or by its name alone (looked up in DatabaseServices, Geometry, Colors).</summary>
        Friend Shared Function ResolveType(name As String) As Type
            For Each sp In Spaces
                Dim t = GetType(Codec).Assembly.GetType(sp & name, False)
                If t IsNot Nothing Then Return t
            Next
            Dim other = Type.GetType(name, False)
            If other IsNot Nothing Then Return other
            Throw New FormatException("Unknown type in drawing file: " & name)
        End Function
        Private Shared Function TypeName(t As Type) As String
            If t.Assembly IsNot GetType(Codec).Assembly Then Return t.AssemblyQualifiedName.Replace(" ", "")
            Return If(ResolveType(t.Name) Is t, t.Name, t.FullName)
        End Function

        ''' <summary>Percent-escapes the characters that separate values: % blank , = and line breaks.</summary>
        Private Shared Function Esc(s As String) As String
            If s.IndexOfAny(Special) < 0 Then Return s
            Dim sb As New Text.StringBuilder(s.Length + 16)
            For Each ch In s
                If Array.IndexOf(Special, ch) >= 0 Then sb.Append("%"c).Append(AscW(ch).ToString("X2")) Else sb.Append(ch)
            Next
            Return sb.ToString
        End Function
        Private Shared ReadOnly Special As Char() = {"%"c, " "c, ","c, "="c, ControlChars.Cr, ControlChars.Lf}
        Private Shared Function Unesc(s As String) As String
            If s.IndexOf("%"c) < 0 Then Return s
            Dim sb As New Text.StringBuilder(s.Length)
            Dim i = 0
            While i < s.Length
                If s(i) = "%"c AndAlso i + 2 < s.Length Then
                    sb.Append(ChrW(Convert.ToInt32(s.Substring(i + 1, 2), 16))) : i += 3
                Else
                    sb.Append(s(i)) : i += 1
                End If
            End While
            Return sb.ToString
        End Function

        Friend Shared Function Enc(v As Object) As String
            If v Is Nothing Then Return "~"
            Dim t = v.GetType
            If TypeOf v Is String Then Return "s" & Esc(CStr(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), "b1", "b0")
            If t.IsEnum Then Return "e" & Convert.ToInt64(v).ToString(Inv)
            If TypeOf v Is Double OrElse TypeOf v Is Single Then Return "d" & CDbl(v).ToString("R", Inv)
            If TypeOf v Is Integer Then Return "i" & CInt(v).ToString(Inv)
            If TypeOf v Is Short Then Return "h" & CShort(v).ToString(Inv)
            If TypeOf v Is Long Then Return "l" & CLng(v).ToString(Inv)
            If TypeOf v Is Byte Then Return "y" & CByte(v).ToString(Inv)
            If TypeOf v Is ObjectId Then Return "o" & CType(v, ObjectId).HandleValue.ToString("X")
            If TypeOf v Is Byte() Then Return "x" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
            If TypeOf v Is DateTime Then Return "t" & CDate(v).ToString("o", Inv)
            If t.IsPrimitive OrElse TypeOf v Is Decimal Then Return "p" & t.FullName & ":" & Convert.ToString(v, Inv)
            If TypeOf v Is DBObject AndAlso Not CType(v, DBObject).IsInternalValue Then
                Throw New InvalidOperationException("Database objects are written by reference only")
            End If
            If TypeOf v Is IList Then
                Dim parts As New List(Of String)
                For Each it In CType(v, IList) : parts.Add(Esc(Enc(it))) : Next
                Return "L" & String.Join(",", parts)
            End If
            Dim fs As New List(Of String)
            For Each f In Fields(t)
                fs.Add(f.Name & "=" & Esc(Enc(f.GetValue(v))))
            Next
            Return "c" & TypeName(t) & ":" & String.Join(",", fs)
        End Function

        Friend Shared Function Dec(s As String, declared As Type, ctx As Ctx) As Object
            If s = "~" Then Return Nothing
            Dim tag = s(0), p = s.Substring(1)
            Select Case tag
                Case "s"c : Return Unesc(p)
                Case "b"c : Return p = "1"
                Case "e"c
                    Dim n = Long.Parse(p, Inv)
                    If declared IsNot Nothing AndAlso declared.IsEnum Then Return [Enum].ToObject(declared, n)
                    Return CInt(n)
                Case "d"c : Return Double.Parse(p, Inv)
                Case "i"c : Return Integer.Parse(p, Inv)
                Case "h"c : Return Short.Parse(p, Inv)
                Case "l"c : Return Long.Parse(p, Inv)
                Case "y"c : Return Byte.Parse(p, Inv)
                Case "x"c
                    Dim b(p.Length \ 2 - 1) As Byte
                    For i = 0 To b.Length - 1 : b(i) = Convert.ToByte(p.Substring(2 * i, 2), 16) : Next
                    Return b
                Case "t"c : Return DateTime.Parse(p, Inv, DateTimeStyles.RoundtripKind)
                Case "p"c
                    Dim k = p.IndexOf(":"c)
                    Return Convert.ChangeType(p.Substring(k + 1), Type.GetType(p.Substring(0, k), True), Inv)
                Case "o"c
                    Dim h = Long.Parse(p, NumberStyles.HexNumber)
                    If h = 0 OrElse ctx Is Nothing OrElse ctx.Db Is Nothing Then Return ObjectId.Null
                    Dim nh As Long
                    If ctx.Map IsNot Nothing AndAlso ctx.Map.TryGetValue(h, nh) Then Return New ObjectId(ctx.Db, nh)
                    If ctx.SameDb Then Return New ObjectId(ctx.Db, h)
                    Return ObjectId.Null
                Case "L"c
                    Dim items = If(p = "", New String() {}, p.Split(","c))
                    If declared.IsArray Then
                        Dim et = declared.GetElementType
                        Dim arr = Array.CreateInstance(et, items.Length)
                        For i = 0 To items.Length - 1 : arr.SetValue(Dec(Unesc(items(i)), et, ctx), i) : Next
                        Return arr
                    End If
                    Dim lst = CType(Activator.CreateInstance(declared, True), IList)
                    Dim itemType = GetType(Object)
                    For Each it In declared.GetInterfaces
                        If it.IsGenericType AndAlso it.GetGenericTypeDefinition Is GetType(IList(Of )) Then itemType = it.GetGenericArguments(0)
                    Next
                    For Each it In items : lst.Add(Dec(Unesc(it), itemType, ctx)) : Next
                    Return lst
                Case "c"c
                    Dim k = p.IndexOf(":"c)
                    Dim t = ResolveType(p.Substring(0, k))
                    Return SetFields(Activator.CreateInstance(t, True), p.Substring(k + 1), ctx)
            End Select
            Throw New FormatException("Bad value: " & s)
        End Function

        ''' <summary>Sets the fields and returns the object (structures are boxed values, so the filled box is returned).</summary>
        Private Shared Function SetFields(o As Object, body As String, ctx As Ctx) As Object
            Dim byName = Fields(o.GetType).ToDictionary(Function(f) f.Name)
            If body = "" Then Return o
            Dim members As New List(Of MemberInfo), data As New List(Of Object)
            For Each part In body.Split(","c)
                Dim e = part.IndexOf("="c)
                Dim f As FieldInfo = Nothing
                If byName.TryGetValue(part.Substring(0, e), f) Then members.Add(f) : data.Add(Dec(Unesc(part.Substring(e + 1)), f.FieldType, ctx))
            Next
            Return System.Runtime.Serialization.FormatterServices.PopulateObjectMembers(o, members.ToArray, data.ToArray)
        End Function

        ''' <summary>One line for a database object (or the database header).</summary>
        Friend Shared Function ObjectLine(o As Object) As String
            Dim sb As New Text.StringBuilder(TypeName(o.GetType))
            For Each f In Fields(o.GetType)
                sb.Append(" "c).Append(f.Name).Append("="c).Append(Enc(f.GetValue(o)))
            Next
            Return sb.ToString
        End Function

        ''' <summary>Fills the fields of an existing instance from a line made by ObjectLine (type name is skipped).</summary>
        Friend Shared Sub ReadInto(o As Object, line As String, ctx As Ctx)
            Dim byName = Fields(o.GetType).ToDictionary(Function(f) f.Name)
            Dim parts = line.Split(" "c)
            For i = 1 To parts.Length - 1
                Dim e = parts(i).IndexOf("="c)
                If e < 0 Then Continue For
                Dim f As FieldInfo = Nothing
                If byName.TryGetValue(parts(i).Substring(0, e), f) Then f.SetValue(o, Dec(parts(i).Substring(e + 1), f.FieldType, ctx))
            Next
        End Sub

        Friend Shared Function NewFromLine(line As String, ctx As Ctx) As Object
            Dim t = ResolveType(line.Split(" "c)(0))
            Dim o = Activator.CreateInstance(t, True)
            ReadInto(o, line, ctx)
            Return o
        End Function
    End Class
End Namespace
