' The library's one short example: sets clsBrinoFen's properties from Name=Value arguments, calls
' Display, then prints OK and, when set, FingerLookupExValues.
Module Program

    <STAThread>
    Sub Main(ByVal sArgs() As String)
        Dim oBrinoFen As New BrinoFen.clsBrinoFen
        For Each sArg As String In sArgs
            Dim sName As String = Split(sArg, "=", 2)(0)
            Dim sValue As String = Mid(sArg, Len(sName) + 2)
            Dim oProperty As System.Reflection.PropertyInfo = GetType(BrinoFen.clsBrinoFen).GetProperty(sName)
            If oProperty.PropertyType Is GetType(String()) Then
                oProperty.SetValue(oBrinoFen, Split(sValue, ","))
            ElseIf oProperty.PropertyType Is GetType(Byte()) Then
                ' A Byte() value names a file; its ...Length property takes the file's size.
                Dim oBytes() As Byte = System.IO.File.ReadAllBytes(sValue)
                oProperty.SetValue(oBrinoFen, oBytes)
                GetType(BrinoFen.clsBrinoFen).GetProperty(Replace(sName, "ByteArray", "Length")).SetValue(oBrinoFen, CLng(oBytes.Length))
            Else
                oProperty.SetValue(oBrinoFen, Convert.ChangeType(sValue, oProperty.PropertyType))
            End If
        Next

        oBrinoFen.Display()

        Console.WriteLine("OK=" & oBrinoFen.OK)
        If oBrinoFen.FingerLookupExValues IsNot Nothing Then
            Console.WriteLine("FingerLookupExValues=" & Join(oBrinoFen.FingerLookupExValues, ","))
        End If
    End Sub

End Module
