' Declares a COM interface to a mail-sending component, so .NET code can set Host, From, Subject,
' Body and IsHTML, add recipients with AddAddress, then call Send. Strings cross as BSTRs and
' optional arguments as VARIANTs.
Imports System.Runtime.InteropServices

#Region "@ Public Class "
Namespace ASPEMAILLib
    <ComImport, TypeIdentifier, Guid("794D671D-F0F0-11D2-BEB0-009027438003")> _
    Public Interface IMailSender
#Region "Properties/Methods"
        ''' <summary>
        ''' Path is optional and is passed as a VARIANT, and the call returns a Boolean.
        ''' </summary>
        <DispId(1)> Function Send(<[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Path As Object = Nothing) As Boolean
        <DispId(3)> Property Host() As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(5)> Property From() As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(7)> Property Body() As <MarshalAs(UnmanagedType.BStr)> String
        <DispId(8)> Property Subject() As <MarshalAs(UnmanagedType.BStr)> String
        ''' <summary>
        ''' Address is passed as a BSTR, while the optional Name goes as a VARIANT.
        ''' </summary>
        <DispId(9)> Sub AddAddress(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Address As String, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Name As Object = Nothing)
        <DispId(15)> Property IsHTML() As Integer
#End Region
    End Interface
End Namespace
#End Region
