Imports PKIEncryption = System.Security.Cryptography
Imports X509 = System.Security.Cryptography.X509Certificates
Imports CertificateProperty = WelroVo.Core.SafeNativeMethods.CertificateProperty

	' X509Certificate2 extensions that use unmanaged calls to store the PIN for the private key
		' in the unmanaged data structures. 
		''' <summary>
		''' Provides a method to set a user's PIN on the private key of an X.509 certificate for
		''' the current user..
		''' </summary>
Public Module X509Certificate2Extension
	''' <summary>
	''' Sets the PIN on the private key on the certificate.
	''' </summary>
	''' <param name="certificate">The certificate to set the PIN for.</param>
	''' <param name="pin">The PIN for the certificate in plain text</param>
	<System.Runtime.CompilerServices.Extension>
	Public Sub SetPinForPrivateKey(ByVal certificate As X509.X509Certificate2, ByVal pin As String)
		If certificate Is Nothing Then
			Throw New ArgumentNullException("certificate")
		End If
		' PrivateKey is Nothing when the certificate has no private key. The cast fails unless the
		' key is held by a CryptoAPI provider.
		Dim key As PKIEncryption.RSACryptoServiceProvider = DirectCast(certificate.PrivateKey, PKIEncryption.RSACryptoServiceProvider)
		Dim hCryptProv As IntPtr = IntPtr.Zero
		' ASCII turns each non-ASCII character into "?", and "1234" gives four bytes. A Nothing
		' pin throws ArgumentNullException.
		Dim pinBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(pin)
		' Each step throws Win32Exception on failure. So the PIN is set only on a handle for the
		' key's own container, and the handle is attached only after the PIN is accepted.
		SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptAcquireContext(hCryptProv, key.CspKeyContainerInfo.KeyContainerName, key.CspKeyContainerInfo.ProviderName, _
						key.CspKeyContainerInfo.ProviderType, SafeNativeMethods.CryptContextFlags.Silent))
		SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptSetProvParam(hCryptProv, SafeNativeMethods.CryptParameter.KeyExchangePin, pinBytes, 0))
		' With flags 0, the certificate context keeps the provider handle and releases it when the
		' context is freed.
		SafeNativeMethods.Execute(Function() SafeNativeMethods.CertSetCertificateContextProperty(certificate.Handle, CertificateProperty.CryptoProviderHandle, 0, hCryptProv))
	End Sub

	End Module
