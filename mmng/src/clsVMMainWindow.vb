''' <summary>
''' Main window view model adding nothing to clsViewModelBase.
''' </summary>
Public Class clsVMMainWindow
    Inherits clsViewModelBase

End Class
