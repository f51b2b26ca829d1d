#If _MyType <> "Empty" Then

Namespace My

#If Not _MyType = "WebControl" Then

    Partial Friend Class MyApplication

    End Class

#End If

End Namespace

#End If
