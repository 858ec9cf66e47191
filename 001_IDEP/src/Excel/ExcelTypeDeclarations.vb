Namespace Excel

#Region "Excel.Application"
  Public Class Application : Implements IDisposable
    Private Shared _objClassType As Type
    Private Shared _hasNoExcel As Boolean
    Private Shared _excelLoaded As Boolean
    Private _instance As Object

    ''' <summary>
    ''' The outcome is kept in shared flags, so the registry is searched only once per process. The
    ''' environment-variable check sets no flag, so it is read again on every call. When an
    ''' exception is swallowed, _hasNoExcel is set and the function returns False.
    ''' </summary>
    Public Shared Function HasExcel() As Boolean
      If _hasNoExcel Then Return False
      If _excelLoaded Then Return True

      Try
        If "yes".Equals(Environment.GetEnvironmentVariable("IDEP_NO_EXCEL"), StringComparison.OrdinalIgnoreCase) Then
          ' excel reporting can be disabled with this system-wide environment variable
          Return False
        End If
        ' GetTypeFromProgID returns Nothing when no spreadsheet application is registered under
        ' this ProgID.
        _objClassType = Type.GetTypeFromProgID("Excel.Application")
        If _objClassType Is Nothing Then
          _hasNoExcel = True
        End If
        ' This is set even when Excel is missing. Because _hasNoExcel is tested first, later calls
        ' still return False.
        _excelLoaded = True
        Return Not _hasNoExcel
      Catch ex As Exception
        If EH.Handler.IsCritical(ex) Then Throw
        _hasNoExcel = True
      End Try
    End Function

    Public ReadOnly Property Workbooks() As Workbooks
      Get
        ' A new wrapper is made on every access. It holds only the application object and fetches
        ' the collection again on each call.
        Return New Workbooks(_instance)
      End Get
    End Property
    ''' <summary>
    ''' Call HasExcel first and only construct when it returned True. Otherwise _objClassType is
    ''' Nothing and CreateInstance throws.
    ''' </summary>
    Public Sub New()
      'create the class & get an object instance
      _instance = Activator.CreateInstance(_objClassType)
    End Sub

    'protected Dispose for other objects wishing to implement IDispose
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      ' Quit must run before the release, or the hidden Excel process keeps running after the
      ' wrapper is gone. Clearing _instance in Finally makes a second Dispose do nothing, even if
      ' Quit threw.
      If disposing Then
        Try
          'MSExcel object should not be visible to user, therefore exit
          If Not _instance Is Nothing Then
            _instance.GetType().InvokeMember("Quit", System.Reflection.BindingFlags.InvokeMethod, Nothing, _instance, Nothing)
            Runtime.InteropServices.Marshal.ReleaseComObject(_instance)
          End If
        Finally
          _instance = Nothing
        End Try
      End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
      'call the protected dispose
      Dispose(True)

      'we have handled the dispose so it is not necessary to call the finalizer
      GC.SuppressFinalize(Me)
    End Sub
    Public Property Visible() As Boolean
      Get
        Return CBool(_instance.GetType().InvokeMember("Visible", Reflection.BindingFlags.GetProperty, Nothing, _
            _instance, Nothing))
      End Get
      Set(ByVal Value As Boolean)
        _instance.GetType().InvokeMember("Visible", Reflection.BindingFlags.SetProperty, Nothing, _
            _instance, New Object() {Value})
      End Set
    End Property
  End Class

#End Region

#Region "Excel.Workbooks"

  Public Class Workbooks
    Private _parentApplication As Object
    Public Function Add() As Workbook
      Dim wbCollection As Object
      wbCollection = _parentApplication.GetType().InvokeMember( _
        "WorkBooks", Reflection.BindingFlags.GetProperty, Nothing, _
        _parentApplication, Nothing)
      Dim item As Object
      item = wbCollection.GetType().InvokeMember("Add", _
        Reflection.BindingFlags.InvokeMethod, Nothing, wbCollection, Nothing)
      Return New Workbook(item)
    End Function
    'accept a string as argument to Open() and turn it into an object 
    Public Function Open(ByVal fileName As String) As Workbook
      Dim wbCollection As Object
      wbCollection = _parentApplication.GetType().InvokeMember( _
        "WorkBooks", Reflection.BindingFlags.GetProperty, Nothing, _
        _parentApplication, Nothing)
      Dim item As Object
      item = wbCollection.GetType().InvokeMember("Open", _
        Reflection.BindingFlags.InvokeMethod, Nothing, wbCollection, New Object() {fileName})
      'type convert generic object into a Workbook object
      Return New Workbook(item)
    End Function
    ''' <summary>
    ''' This closes every open workbook of the application, not a single one. The forced full
    ''' collection lets wrappers that are no longer referenced be finalized, so their COM references
    ''' are let go.
    ''' </summary>
    Public Sub Close()
      Dim wbCollection As Object
      wbCollection = _parentApplication.GetType().InvokeMember( _
       "WorkBooks", Reflection.BindingFlags.GetProperty, Nothing, _
       _parentApplication, Nothing)
      wbCollection.GetType().InvokeMember("Close", _
         Reflection.BindingFlags.InvokeMethod, Nothing, wbCollection, Nothing)
      ' A failed release is ignored unless the error is critical, because the workbooks are
      ' already closed at this point.
      Try
        Runtime.InteropServices.Marshal.ReleaseComObject(wbCollection)
      Catch ex As Exception
        If EH.Handler.IsCritical(ex) Then Throw
        ' do not care if releasing failed.
      End Try
      GC.GetTotalMemory(True)
    End Sub

    'constructor accepts generic object because it is created in Application 
    Public Sub New(ByVal parent As Object)
      _parentApplication = parent
    End Sub

    'accept numeric index and use index operator call Item property of WorkBook
    Default Public ReadOnly Property Item(ByVal index As Integer) As Workbook
      Get
        Dim wbCollection As Object
        wbCollection = _parentApplication.GetType().InvokeMember( _
            "WorkBooks", Reflection.BindingFlags.GetProperty, Nothing, _
            _parentApplication, Nothing)
        Dim wbItem As Object
        wbItem = wbCollection.GetType().InvokeMember("Item", Reflection.BindingFlags.GetProperty, _
            Nothing, wbCollection, New Object() {index})
        'type convert generic object into a Workbook object
        Return New Workbook(wbItem)
      End Get
    End Property
  End Class
#End Region

#Region "Excel.Workbook"
  Public Class Workbook
    Private _workbook As Object

    'accept generic object as argument, assign to class variable
    'This is done because Excel.Workbook collection is being 
    'handled as late bound object, not earlybound class
    Public Sub New(ByVal workbook As Object)
      _workbook = workbook
    End Sub

    Public Sub Save()
      _workbook.GetType().InvokeMember("Save", Reflection.BindingFlags.InvokeMethod, Nothing, _workbook, Nothing)
    End Sub

    Public Sub SaveAs(ByVal fileName As String)
      _workbook.GetType().InvokeMember("SaveAs", Reflection.BindingFlags.InvokeMethod, Nothing, _workbook, New Object() {fileName})
    End Sub

    ''' <summary>
    ''' The COM object is released here, so this Workbook must not be used again after Close.
    ''' </summary>
    Public Sub Close()
      _workbook.GetType().InvokeMember("Close", Reflection.BindingFlags.InvokeMethod, Nothing, _workbook, Nothing)
      Runtime.InteropServices.Marshal.ReleaseComObject(_workbook)
      'Needed to release the Excel.Application object.

      GC.GetTotalMemory(True)
    End Sub

    Public ReadOnly Property Worksheets() As Worksheets
      Get
        Return New Worksheets(_workbook)
      End Get
    End Property

  End Class
#End Region

#Region "Excel.Worksheets"

  Public Class Worksheets
    Private _parentWorkbook As Object

    'accept generic object as argument, assign to class variable
    'This is done because Excel.Workbook collection is being 
    'handled as late bound object, not earlybound class
    Public Sub New(ByVal parent As Object)
      _parentWorkbook = parent
    End Sub

    ''' <summary>
    ''' Excel collections are 1-based, so index 1 is the first sheet.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Worksheet
      Get
        'retrieve Worksheets collection from Parent object
        Dim wsCollection As Object
        wsCollection = _parentWorkbook.GetType().InvokeMember("Worksheets", _
            Reflection.BindingFlags.GetProperty, Nothing, _
            _parentWorkbook, Nothing)

        Dim wsItem As Object
        'call Item Property of Worksheets collection
        wsItem = wsCollection.GetType().InvokeMember("Item", _
            Reflection.BindingFlags.GetProperty, Nothing, _
            wsCollection, New Object() {index})

        'cast Generic item object into a Worksheet object
        Return New Worksheet(wsItem)
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal sheetName As String) As Worksheet
      Get
        'retrieve Worksheets collection from Parent object
        Dim wsCollection As Object
        wsCollection = _parentWorkbook.GetType().InvokeMember("Worksheets", _
            Reflection.BindingFlags.GetProperty, Nothing, _
            _parentWorkbook, Nothing)

        Dim ws As Worksheet
        Dim wsItem As Object
        'call Item Property of Worksheets collection
        wsItem = wsCollection.GetType().InvokeMember("Item", _
            Reflection.BindingFlags.GetProperty, Nothing, _
            wsCollection, New Object() {sheetName})

        'cast Generic item object into a Worksheet object
        ws = New Worksheet(wsItem)
        Return ws
      End Get
    End Property

    Public ReadOnly Property Count() As Integer
      Get
        'retrieve Worksheets collection from Parent object
        Dim wsCollection As Object
        wsCollection = _parentWorkbook.GetType().InvokeMember("Worksheets", Reflection.BindingFlags.GetProperty, _
            Nothing, _parentWorkbook, Nothing)

        Return CInt(wsCollection.GetType().InvokeMember("Count", Reflection.BindingFlags.GetProperty, _
            Nothing, wsCollection, Nothing))
      End Get
    End Property

  End Class
#End Region

#Region "Excel.WorkSheet"
  Public Class Worksheet
    Private _worksheet As Object

    Public ReadOnly Property UsedRange() As Range
      Get
        Return New Range(_worksheet.GetType().InvokeMember("UsedRange", _
            Reflection.BindingFlags.GetProperty, Nothing, _
            _worksheet, Nothing))
      End Get
    End Property

    Public ReadOnly Property Name() As String
      Get
        Return _worksheet.GetType().InvokeMember("Name", _
            Reflection.BindingFlags.GetProperty, Nothing, _
            _worksheet, Nothing).ToString()
      End Get
    End Property


    Public Sub New(ByVal worksheet As Object)
      _worksheet = worksheet
    End Sub
  End Class
#End Region

#Region "Excel.Range"
  Public Class Range
    Private _range As Object

    Public Sub New(ByVal range As Object)
      _range = range
    End Sub

    ''' <summary>
    ''' For a range of several cells Excel returns a 1-based two-dimensional array, which is what
    ''' this cast expects.
    ''' </summary>
    Public ReadOnly Property Value() As Object(,)
      Get
        Return CType(_range.GetType().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, _range, Nothing), Object(,))
      End Get
    End Property
  End Class
#End Region

End Namespace
