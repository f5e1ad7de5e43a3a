Imports LORDETRA.FRW.TTDeveloper
Imports LORDETRA.FRW.TTSeqCreator

' A short tour of the library: spell a number, then draw and store the next number of a sequence
' held in MariaDB.
Module Program
    Sub Main()
        Dim strManip As New StrManip
        Console.WriteLine("215 spelled:" & strManip.spell("215"))

        Dim seq As New clsDAL_SeqCreator
        seq.FuncInitComp()
        Dim purpose As String = "EXAMPLE"
        If seq.InitializeSeqProperties(purpose, 1, 1, 0, "EX-", "", CStr(Year(Now))) = 1 Then
            Console.WriteLine("Sequence " & purpose & " initialised")
        End If
        Dim nextValue As Collection = seq.GetNextValue(purpose)
        Console.WriteLine("Next value: " & nextValue("Value"))
        Dim stored As Collection = seq.SetNextValue(nextValue, purpose)
        Console.WriteLine("Stored (Changed = " & stored("Changed") & "); current value now " & seq.GetCurrentValue(purpose)("Value"))
    End Sub
End Module
