Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

''' <summary>
'''	Provides functions for accessing the basic cryptographic services implemented by CryptoAPI.
''' </summary>
Friend Module SafeNativeMethods

    ''' <summary>
    ''' Returns a safe method for calling an unmanaged method or platform invoke method. Any
    ''' errors are thrown as Win32 exceptions.
    ''' </summary>
    ''' <param name="action">An action that invokes an unmanaged method as safely as possible. </param>
    ''' <remarks>Many unmanaged methods simply return TRUE or FALSE. In the case of FALSE, 
    ''' GetLastError() will return the code indicating the cause. This performs the main
    ''' method call, and throws the appropriate Win32 exception if error code occurred.</remarks>
    Public Sub Execute(ByVal action As Func(Of Boolean))
        ' GetLastWin32Error returns the right code only if the wrapped call sets the last error.
        ' DllImport sets it explicitly here, and Declare sets it by default.
        If Not action() Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
    End Sub


    ''' <summary>
    ''' Flags used with CryptoAPI.
    ''' </summary>
    ''' <remarks>There are MANY flags in total; the list presented here is
    ''' a subset.</remarks>
    Friend Enum CryptContextFlags As Integer
        None = 0
        ''' <summary>
        ''' Same value as CryptoAPI CRYPT_SILENT. The provider must not show any UI, so a call that
        ''' would need a PIN prompt fails instead.
        ''' </summary>
        Silent = &H40
    End Enum

    ''' <summary>
    ''' The various encoding formats in which a certificate may be stored.
    ''' </summary>
    Public Const CRYPT_ASN_ENCODING As Long = 1
    Public Const CRYPT_NDR_ENCODING As Long = 2
    ''' <summary>
    ''' The X509 names are aliases, so X509_ASN_ENCODING is 1 and X509_NDR_ENCODING is 2.
    ''' </summary>
    Public Const X509_ASN_ENCODING As Long = CRYPT_ASN_ENCODING
    Public Const X509_NDR_ENCODING As Long = CRYPT_NDR_ENCODING
    Public Const PKCS_7_ASN_ENCODING As Long = &H10000
    Public Const PKCS_7_NDR_ENCODING As Long = &H20000

    ''' <summary>
    ''' &amp;H10000 Or 1 gives &amp;H10001, the combined encoding value that certificate and message
    ''' functions take.
    ''' </summary>
    Public Const PKCS_7_OR_X509_ASN_ENCODING As Long = PKCS_7_ASN_ENCODING Or X509_ASN_ENCODING

    ''' <summary>
    ''' Parameter types that can be passed to cryptographic methods to specify
    ''' additional data necessary to complete a request.
    ''' </summary>
    Friend Enum CryptParameter As Integer
        None = 0
        ''' <summary>
        ''' Same value as PP_KEYEXCHANGE_PIN. It sets the PIN for the key exchange key in the
        ''' container the handle refers to.
        ''' </summary>
        KeyExchangePin = &H20
    End Enum

    ''' <summary>
    ''' The type of property that can be set or retrieved from a certificate.
    ''' </summary>
    ''' <remarks>Important: there are MORE properties than listed here. The definitive
    ''' list can be found in the CryptoAPI headers.</remarks>
    Friend Enum CertificateProperty As Integer
        None = 0
        ''' <summary>
        ''' Same value as CERT_KEY_PROV_HANDLE_PROP_ID. For this property, pvData is the provider
        ''' handle itself rather than a pointer to a structure.
        ''' </summary>
        CryptoProviderHandle = 1
    End Enum

    ''' <summary>
    ''' Gets a handle to a specific cryptographic service provider (CSP).
    ''' </summary>
    ''' <param name="phProv">Receives a handle to a CSP.</param>
    ''' <param name="pszContainer">The name of the key container. May be null.</param>
    ''' <param name="pszProvider">The name of the CSP.</param>
    ''' <param name="dwProvType">The type of provider to acquire.</param>
    ''' <param name="dwFlags">Flags specifying how the context should be acquired.</param>
    ''' <returns>If the function succeeds, the function returns nonzero(TRUE).
    ''' If the function fails, it returns 0(FALSE). Call GetLastError() to 
    ''' get error information. </returns>
    ''' <remarks>This must be called before most other CryptoAPI
    ''' methods.</remarks>
    Public Declare Ansi Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextA" (ByRef phProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, _
    ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Boolean

    ''' <summary>
    ''' Associates a cryptographic service provider (CSP) with an X509 certificate.
    ''' </summary>
    ''' <param name="pCertContext">A pointer to the certificate to which the provider 
    ''' handle is attached. This is typically found in an X509 certificate's Handle 
    ''' object.</param>
    ''' <param name="propertyId">Type of property.</param>
    ''' <param name="dwFlags">Flag values</param>
    ''' <param name="pvData">A pointer to a data structure that depends on the value
    ''' of dwPropID. </param>
    ''' <remarks>If FALSE is returned, call GetLastError() for the error code.</remarks>
	<DllImport("CRYPT32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
	Public Function CertSetCertificateContextProperty(ByVal pCertContext As IntPtr, ByVal propertyId As CertificateProperty, _
	ByVal dwFlags As UInteger, pvData As IntPtr) As Boolean
	End Function

    ''' <summary>
    ''' Specifies additional data to be used by a cryptographic service provider (CSP). 
    ''' </summary>
    ''' <param name="hProv">A handle to a cryptographic service provider (CSP). It must
    ''' be a valid handle returned by CryptAcquireContext function.</param>
    ''' <param name="dwParam">Specifies an additional parameter to be used as input to 
    ''' the cryptographic service provider (CSP).</param>
    ''' <param name="pbData">A pointer to the data.</param>
    ''' <param name="dwFlags">This value varies with the query type specified in 
    ''' dwParam.</param>
    ''' <returns>If successful, the function returns non-zero (TRUE). If FALSE, 
    ''' call GetLastError().</returns>
	<DllImport("advapi32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
	Public Function CryptSetProvParam(ByVal hProv As IntPtr, ByVal dwParam As CryptParameter, ByVal pbData() As Byte, ByVal dwFlags As UInteger) As Boolean
	End Function

End Module
