Imports System.IO
Imports RENLAVO.Utilities.Shell

''' <summary>
''' Reads one extension block: dotnet run --project example -- FILE OFFSET CLASS
''' </summary>
Module Program

    ''' <summary>
    ''' Expects three arguments: a file path, a byte offset into that file, and a class name in the
    ''' RENLAVO.Utilities.Shell namespace.
    ''' </summary>
    Sub Main(args As String())
        Using reader As New BinaryReader(File.OpenRead(args(0)))
            reader.BaseStream.Seek(Long.Parse(args(1)), SeekOrigin.Begin)
            ' The class is looked up in the assembly that declares HiddenItem; passing True makes
            ' an unknown name throw, and the cast throws unless the class derives from HiddenItem.
            Dim item = CType(Activator.CreateInstance(GetType(HiddenItem).Assembly.GetType("RENLAVO.Utilities.Shell." & args(2), True)), HiddenItem)
            item.ReadFrom(reader)
            ' Prints every public property found by reflection.
            For Each prop In item.GetType().GetProperties()
                Console.WriteLine($"{prop.Name} = {prop.GetValue(item)}")
            Next
            Console.WriteLine($"TryRead = {item.TryRead()}")
        End Using
    End Sub

End Module
