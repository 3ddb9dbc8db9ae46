Partial Public Class AppSetting

End Class
