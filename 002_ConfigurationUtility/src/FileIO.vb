Imports System.Windows.Forms
Partial Public Class CaltaDex
    Public Class FileIO
        Public Shared Function SaveDialog()

        End Function
        Public Shared Function LoadDialog()

        End Function


        Public Shared Function SaveQuiet()

        End Function
        Public Shared Function LoadQuiet()

        End Function
        Public Shared Function CheckFileExistance()

        End Function
    End Class

End Class
