Imports System.Security.Cryptography
Imports System.Text
Module Encriptacion

	''' <summary>
	''' Encrypts the UTF-8 bytes of Input with TripleDES and returns the ciphertext as Base64 text.
	''' Desencriptar can reverse it because both functions build the same key and IV.
	''' </summary>
	Public Function Encriptar(ByVal Input As String) As String

		Dim DES As New TripleDESCryptoServiceProvider

		Dim IV() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes("<IV-8CH>")

		Dim Key() As Byte = Convert.FromBase64String("83WpamQBIGxmOmsBM4oG2mWtTBvJD9l/")

		' Get the bytes of the string

		Dim bytesToBeEncrypted As Byte() = System.Text.Encoding.UTF8.GetBytes(Input)

		' TripleDES takes a 16- or 24-byte key and an 8-byte IV, which is its block size. A value
		' of any other length makes these setters throw.
		DES.Key = Key
		DES.IV = IV

		Dim bytesEncrypted As Byte() = DES.CreateEncryptor().TransformFinalBlock(bytesToBeEncrypted, 0, bytesToBeEncrypted.Length)

		Return Convert.ToBase64String(bytesEncrypted)

	End Function

	Public Function Desencriptar(ByVal Input As String) As String

		Dim DES As New TripleDESCryptoServiceProvider

		Dim IV() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes("<IV-8CH>")

		Dim Key() As Byte = Convert.FromBase64String("83WpamQBIGxmOmsBM4oG2mWtTBvJD9l/")

		Dim bytesToDeCrypted As Byte() = Convert.FromBase64String(Input)

		DES.Key = Key
		DES.IV = IV

		' Input that is not valid Base64, or was not produced by Encriptar, throws here or in
		' FromBase64String instead of returning a string.
		Dim bytesDecrypted As Byte() = DES.CreateDecryptor().TransformFinalBlock(bytesToDeCrypted, 0, bytesToDeCrypted.Length)

		Return Encoding.UTF8.GetString(bytesDecrypted)
	End Function
End Module
