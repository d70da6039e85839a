Imports System.Linq

''' <summary>Runs the example of the part named by the first argument (PartNNN.Run).</summary>
Public Module Program

    <STAThread>
    Public Function Main(ByVal args() As String) As Integer
        Dim example As Type = If(args.Length = 0, Nothing, GetType(Program).Assembly.GetTypes().FirstOrDefault(Function(t) t.Name = "Part" & args(0)))
        If example Is Nothing Then
            Console.Error.WriteLine("usage: VBExamples.exe PART [arguments]; parts: " &
                String.Join(" ", GetType(Program).Assembly.GetTypes().Where(Function(t) t.Name.StartsWith("Part")).Select(Function(t) t.Name.Substring(4)).OrderBy(Function(n) n)))
            Return 2
        End If
        Dim result As Object = example.GetMethod("Run", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {args.Skip(1).ToArray()})
        Return If(TypeOf result Is Integer, CInt(result), 0)
    End Function

End Module
