Imports Common

Partial Public Class CDriverTubi
    Implements IDriverTubi

End Class
