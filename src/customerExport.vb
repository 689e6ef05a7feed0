' Declares the CustomerExport class, which holds no members or code.
Imports MYOB.AccountRight.SDK.Contracts
Imports MYOB.AccountRight.SDK

Public Class CustomerExport

End Class
