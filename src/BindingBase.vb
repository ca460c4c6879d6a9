Imports System.Net

Public MustInherit Class BindingBase

	Implements IBinding

	Public MustOverride ReadOnly Property Protocol() As String Implements IBinding.Protocol

	Public MustOverride ReadOnly Property EndPoint() As IPEndPoint Implements IBinding.EndPoint

	Public MustOverride Property Host() As String Implements IBinding.Host

	Public MustOverride Property CertificateStoreName() As String Implements IBinding.CertificateStoreName

	Public MustOverride Property CertificateHash() As Byte() Implements IBinding.CertificateHash

	Public MustOverride ReadOnly Property Site() As IWebSite Implements IBinding.Site

	Public Property IPAddress() As String Implements IBinding.IPAddress
		Get
			Dim IPAddressString As String = EndPoint.Address.ToString()
			If IPAddressString = "0.0.0.0" Then
				IPAddressString = String.Empty
			End If
			Return IPAddressString
		End Get
		Set(ByVal value As String)
			' Nothing or "" becomes 0.0.0.0. Text that does not parse, such as "abc", leaves the
			' endpoint unchanged and raises neither the hook nor an error.
			Dim IPAddressInstance As System.Net.IPAddress = ParseIPAddress(value)
			If IPAddressInstance IsNot Nothing Then
				EndPoint.Address = IPAddressInstance
				OnIPAddressChanged(IPAddressInstance)
			End If
		End Set
	End Property

	Public Property BindsToAllAvailableIPAddresses() As Boolean Implements IBinding.BindsToAllAvailableIPAddresses
		Get
			Return String.IsNullOrEmpty(IPAddress)
		End Get
		Set(ByVal value As Boolean)
			' False keeps the address, which the caller sets.
			If value Then IPAddress = String.Empty
		End Set
	End Property

	Protected Overridable Sub OnIPAddressChanged(ByVal Address As System.Net.IPAddress)

	End Sub

	''' <summary>
	''' The port is not range-checked, and the hook runs even when the value is unchanged.
	''' </summary>
	Public Property Port() As Integer Implements IBinding.Port
		Get
			Return EndPoint.Port
		End Get
		Set(ByVal value As Integer)
			EndPoint.Port = value
			OnPortChanged(value)
		End Set
	End Property

	Protected Overridable Sub OnPortChanged(ByVal Port As Integer)

	End Sub

	Protected Function ParseIPAddress(ByVal IPString As String) As System.Net.IPAddress
		Dim IPReturn As System.Net.IPAddress = Nothing
		If String.IsNullOrEmpty(IPString) Then
			IPReturn = New System.Net.IPAddress(0L)
		ElseIf Not (System.Net.IPAddress.TryParse(IPString, IPReturn)) Then
			IPReturn = Nothing
		End If
		Return IPReturn
	End Function

End Class
