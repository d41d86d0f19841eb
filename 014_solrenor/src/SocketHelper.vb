Imports System.Net.Sockets
Imports System.Net

Public Module SocketHelper

	Public Function CreateSocket(dual As Boolean, protocol As ProtocolType) As Socket

		Dim socktype As SocketType = If(protocol = ProtocolType.Tcp, SocketType.Stream, SocketType.Dgram)
		Dim sock As Socket

		If dual = False Then

			'create ipv4 socket
			sock = New Socket(AddressFamily.InterNetwork, socktype, protocol)

		Else

			Dim newsock As Socket = Nothing
			Dim failed As Boolean

			Try

				'create dual socket by creating ipv6 socket and setting it dual
				newsock = New Socket(AddressFamily.InterNetworkV6, socktype, protocol)
				' Clearing IPv6Only lets this IPv6 socket also carry IPv4 traffic as mapped
				' addresses; if either step throws, the catch falls back to IPv4.
				newsock.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, False)

			Catch ex As Exception

				failed = True

			End Try

			If failed = False Then

				sock = newsock

			Else

				'setting dual socket failed close socket and create ipv4 socket as fallback
				newsock?.Close()
				' Any failure creating or configuring the IPv6 socket ends here, so the caller
				' still gets a usable IPv4 socket.
				sock = New Socket(AddressFamily.InterNetwork, socktype, protocol)

			End If

		End If

		Return sock

	End Function

	Public Function MapToIPv6(address As IPAddress) As IPAddress

		Dim newaddress As String = "::ffff:" & address.ToString
		Dim mappedaddress As IPAddress = Nothing

		'try to parse address
		If IPAddress.TryParse(newaddress, mappedaddress) = True Then
			address = mappedaddress
		End If

		Return address

	End Function

End Module
