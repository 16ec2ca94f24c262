Module public_objects
    Public bb As Boolean
    Public major As New olampus_ns.master
    ''' <summary>
    ''' Module fields initialize in declaration order, so this must stay below major or it would
    ''' call pro_name on Nothing.
    ''' </summary>
    Public soft_title As String = major.pro_name("")
    Public au As New font_reader
    Public yg As New font_reader
    Public activate_main_first_message As String = "کاربر گرامی: ابتدا با اجرای برنامه اصلی نسبت به فعالسازی برنامه اقدام کرده سپس کد جدید را فعال نمایید"
End Module

Class tl
End Class
