' The seed that Audio.Init and Listen.Init compare with: the tests start behind that check.
Module Seed
    Public Const Value As Integer = &H7EBBD07C
End Module
