' Writes each NAME=VALUE pair under the key path given first, then lists the key's values.
Module Example
    Sub Main(ByVal args As String())
        Dim keyPath As String = args(0)
        For Each pair As String In args.Skip(1)
            ' Split with a count of 2 keeps any later '=' signs in the value, so "a=b=c" writes
            ' value a with data "b=c".
            Dim parts As String() = pair.Split({"="c}, 2)
            mRegistry.SetValue(keyPath, parts(0), , parts(1))
            If mRegistry.LastFailed Then Console.WriteLine("Failed to write " & parts(0) & " under " & keyPath)
        Next
        Dim names As List(Of String) = mRegistry.GetValueNameList(keyPath)
        ' A failed listing returns Nothing, as the tests show for a missing key, so Main stops
        ' here instead of looping over it.
        If mRegistry.LastFailed Then Console.WriteLine("Failed to list the values of " & keyPath) : Return
        For Each name As String In names
            Dim data As Object = mRegistry.GetValue(keyPath, name)
            If mRegistry.LastFailed Then Console.WriteLine("Failed to read " & name) Else Console.WriteLine(name & " = " & data.ToString())
        Next
    End Sub
End Module
