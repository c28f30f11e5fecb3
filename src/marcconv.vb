''' <summary>
''' Declares a module holding one private module-level string field.
''' </summary>
Module MarcConv
    Dim s As String = "เกี่ยวกับ Google ทั้งหมดไปที่ GoogleFrance"
End Module
