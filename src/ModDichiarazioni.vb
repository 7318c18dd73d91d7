''' <summary>
''' Binds subroutines in the native library UnilabSNew.Dll so managed code can call them; each one
''' takes a fluid name together with its length as a separate argument.
''' </summary>
Module ModDichiarazioni


    ''' <summary>
    ''' ByRef arguments pass variable addresses, so the DLL can write Tmin, Tmax, Tfreeze, IND and
    ''' ier back into the caller's variables; a Declare without Unicode marshals FluidName as ANSI.
    ''' </summary>
    Declare Sub CREAFLUIDOPURO Lib "UnilabSNew.Dll" (ByRef CoeffiPolt As Double, ByRef Tmin As Double, ByRef Tmax As Double, ByRef Tfreeze As Double, ByRef IND As Integer, ByRef ier As Integer, ByVal FluidName As String, ByVal length As Integer)
    Declare Sub CREAGASPURO Lib "UnilabSNew.Dll" (ByRef CoeffiPolt As Double, ByRef Tmin As Double, ByRef Tmax As Double, ByRef Tfreeze As Double, ByRef IND As Integer, ByRef ier As Integer, ByVal FluidName As String, ByVal length As Integer)
    Declare Sub CREAMISCELA Lib "UnilabSNew.Dll" (ByVal FluidName As String, ByVal length As Integer)
    Declare Sub CREAMISCELANEW Lib "UnilabSNew.Dll" (ByRef ITIPO As Integer, ByVal FluidName As String, ByVal length As Integer)
    ''' <summary>
    ''' Same range and status arguments as CREAFLUIDOPURO, with Tabella and PM in place of
    ''' CoeffiPolt.
    ''' </summary>
    Declare Sub CREAFLUIDOPUROT Lib "UnilabSNew.Dll" (ByRef Tabella As Double, ByRef PM As Double, ByRef Tmin As Double, ByRef Tmax As Double, ByRef Tfreeze As Double, ByRef IND As Integer, ByRef ier As Integer, ByVal FluidName As String, ByVal length As Integer)
    Declare Sub CREAGASPUROT Lib "UnilabSNew.Dll" (ByRef Tabella As Double, ByRef PM As Double, ByRef Tmin As Double, ByRef Tmax As Double, ByRef Tfreeze As Double, ByRef IND As Integer, ByRef ier As Integer, ByVal FluidName As String, ByVal length As Integer)

End Module
