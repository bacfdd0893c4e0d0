' Does InfoPath's part and no more: loads the 施工管理_受注 form, clicks JamilaSample's button
' btnJamila, then closes the form.
Module Example
    Sub Main()
        Dim form As New 施工管理_受注.FormCode(Nothing)
        AddHandler form.Startup, Sub() Console.WriteLine("施工管理_受注: Startup")
        AddHandler form.Shutdown, Sub() Console.WriteLine("施工管理_受注: Shutdown")
        form.Start()
        Call New JamilaSample.FormCode().btnJamila_Clicked(Nothing, New Microsoft.Office.InfoPath.ClickedEventArgs())
        form.Close()
    End Sub
End Module
