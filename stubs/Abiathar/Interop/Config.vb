' Stand-in for the editor's config classes (the editor can't be had here). BriberiaConfig keeps a
' config's public fields in a plain text file: "Name = value" a line, "Name {" ... "}" around a
' nested config, "Name [" ... "]" around a list of them with "{" ... "}" an item, and "# " before
' a field that has a comment. FleexConfig reads the same layout from a reader.
Imports System.Globalization

Namespace Interop
    <AttributeUsage(AttributeTargets.Class)> Public Class BriberiaConfHostAttribute : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Field)> Public Class BriberiaConfExemptAttribute : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Field)> Public Class BriberiaConfCommentAttribute : Inherits Attribute
        Public ReadOnly Comment As String
        Public Sub New(Comment As String)
            Me.Comment = Comment
        End Sub
    End Class

    Public Class BriberiaConfig
        Public Sub Load(Path As String)
            Using Reader As New IO.StreamReader(Path)
                ReadFields(Me, Reader)
            End Using
        End Sub

        Public Sub Save(Path As String)
            Using Writer As New IO.StreamWriter(Path)
                WriteFields(Me, Writer, "")
            End Using
        End Sub

        Private Shared Function ConfFields(Target As Object) As IEnumerable(Of FieldInfo)
            Return Target.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance).Where(Function(f) Not f.IsDefined(GetType(BriberiaConfExemptAttribute), True))
        End Function

        Private Shared Sub WriteFields(Target As Object, Writer As IO.TextWriter, Indent As String)
            For Each Field In ConfFields(Target)
                Dim Comment = Field.GetCustomAttribute(Of BriberiaConfCommentAttribute)()
                If Comment IsNot Nothing Then Writer.WriteLine(Indent & "# " & Comment.Comment)
                Dim Value = Field.GetValue(Target)
                If TypeOf Value Is BriberiaConfig Then
                    Writer.WriteLine(Indent & Field.Name & " {")
                    WriteFields(Value, Writer, Indent & "  ")
                    Writer.WriteLine(Indent & "}")
                ElseIf TypeOf Value Is IList Then
                    Writer.WriteLine(Indent & Field.Name & " [")
                    For Each Item In DirectCast(Value, IList)
                        Writer.WriteLine(Indent & "  {")
                        WriteFields(Item, Writer, Indent & "    ")
                        Writer.WriteLine(Indent & "  }")
                    Next
                    Writer.WriteLine(Indent & "]")
                ElseIf Value IsNot Nothing Then
                    Writer.WriteLine(Indent & Field.Name & " = " & Convert.ToString(Value, CultureInfo.InvariantCulture))
                End If
            Next
        End Sub

        Friend Shared Sub ReadFields(Target As Object, Reader As IO.TextReader)
            Do
                Dim Line = Reader.ReadLine()
                If Line Is Nothing Then Return
                Line = Line.Trim()
                If Line = "}" Then Return
                If Line = "" OrElse Line.StartsWith("#") Then Continue Do
                Dim Name = Line.Split(" "c, "="c)(0)
                Dim Field = ConfFields(Target).FirstOrDefault(Function(f) f.Name = Name)
                If Field Is Nothing Then Throw New IO.InvalidDataException("Unknown config field: " & Name)
                If Line.EndsWith("{") Then
                    If Field.GetValue(Target) Is Nothing Then Field.SetValue(Target, Activator.CreateInstance(Field.FieldType))
                    ReadFields(Field.GetValue(Target), Reader)
                ElseIf Line.EndsWith("[") Then
                    Dim List = DirectCast(Activator.CreateInstance(Field.FieldType), IList)
                    Field.SetValue(Target, List)
                    Line = Reader.ReadLine().Trim()
                    While Line = "{"
                        Dim Item = Activator.CreateInstance(Field.FieldType.GetGenericArguments()(0))
                        ReadFields(Item, Reader)
                        List.Add(Item)
                        Line = Reader.ReadLine().Trim()
                    End While
                Else
                    Dim Text = Line.Substring(Line.IndexOf("="c) + 1).Trim()
                    Field.SetValue(Target, Convert.ChangeType(Text, Field.FieldType, CultureInfo.InvariantCulture))
                End If
            Loop
        End Sub
    End Class

    Public Class FleexConfig
        Public Sub Load(Reader As IO.TextReader)
            BriberiaConfig.ReadFields(Me, Reader)
        End Sub
    End Class
End Namespace
