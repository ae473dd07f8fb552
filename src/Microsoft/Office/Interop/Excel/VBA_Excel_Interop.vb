' Declares the small part of Excel's COM object model that this program calls: Font.Bold, a
' workbook's ActiveSheet, Close and SaveCopyAs, and the Workbooks collection's Add and indexer.
' TypeIdentifier marks each interface for type equivalence, so it matches Excel's own type by GUID
' without a primary interop assembly. Each member is reached through its DispId.
Namespace Microsoft.Office.Interop.Excel

#Region "@ Public Class "

#Region "@ Font "
''' <summary>
''' InterfaceIsIDispatch sends every call through IDispatch::Invoke, so each member is found by its
''' DispId and not by its position in the interface.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("0002084D-0000-0000-C000-000000000046"), System.Runtime.InteropServices.TypeIdentifier()> _
Public Interface Font

    ''' <summary>
    ''' Bold is typed as a VARIANT rather than a Boolean, so callers read and write it as Object.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(96)> _
    Property Bold() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> Object
End Interface
#End Region

#Region "@ Workbook "
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("000208DA-0000-0000-C000-000000000046"), System.Runtime.InteropServices.TypeIdentifier()> _
Public Interface _Workbook

    ''' <summary>
    ''' ActiveSheet comes back as a bare IDispatch object, so its members can only be reached by
    ''' late binding.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(307)> _
    ReadOnly Property ActiveSheet() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)> Object
    ''' <summary>
    ''' LCIDConversion(3) makes the marshaller add the caller's locale ID as the fourth unmanaged
    ''' argument, after SaveChanges, Filename and RouteWorkbook.
    ''' </summary>
    <System.Runtime.InteropServices.LCIDConversion(3)> _
    <System.Runtime.InteropServices.DispId(277)> _
    Sub Close(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> Optional ByVal SaveChanges As Object = Nothing, <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> Optional ByVal Filename As Object = Nothing, <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> Optional ByVal RouteWorkbook As Object = Nothing)
    ''' <summary>
    ''' Here the locale ID goes into unmanaged argument slot 1, straight after Filename.
    ''' </summary>
    <System.Runtime.InteropServices.LCIDConversion(1)> _
    <System.Runtime.InteropServices.DispId(175)> _
    Sub SaveCopyAs(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> Optional ByVal Filename As Object = Nothing)
End Interface
#End Region

#Region "@ Workbooks "

''' <summary>
''' Inheriting IEnumerable lets callers loop over the workbooks with For Each.
''' </summary>
<System.Runtime.InteropServices.ComImport(), System.Runtime.InteropServices.Guid("000208DB-0000-0000-C000-000000000046"), System.Runtime.InteropServices.TypeIdentifier()> _
Public Interface Workbooks
    Inherits System.Collections.IEnumerable
    ''' <summary>
    ''' Template is passed as a VARIANT, and the locale ID follows it in slot 1. The new workbook
    ''' comes back as an interface pointer.
    ''' </summary>
    <System.Runtime.InteropServices.LCIDConversion(1)> _
    <System.Runtime.InteropServices.DispId(181)> _
    Function Add(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> Optional ByVal Template As Object = Nothing) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> Workbook
    ''' <summary>
    ''' DispId 0 is the COM default member, so it backs VB default-property access such as
    ''' workbooks(index), with Index passed as a VARIANT.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(0)> _
    Default ReadOnly Property _Default(<System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Struct])> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> Workbook
End Interface

#End Region

#End Region

End Namespace
