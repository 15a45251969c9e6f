Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class CryptoUtil

	''' <summary>
	''' The key array starts with a two-byte header: byte 0 is the 3DES key length and byte 1 the IV
	''' length, followed by the key bytes and then the IV bytes. Its total length must equal both
	''' lengths plus 2. Every failure is traced and returns the text "&lt;error&gt;" instead of
	''' throwing.
	''' </summary>
	Public Shared Function Decrypt(ByVal encryptedtext As String, ByVal key() As Byte) As String
		Const KeyHeaderLength As Integer = 2
		Dim encodedintializationvector() As Byte
		Dim keylist As New ArrayList(key)

		If keylist.Count < KeyHeaderLength OrElse Not keylist.Count = (Convert.ToInt32(keylist(0)) + Convert.ToInt32(keylist(1)) + KeyHeaderLength) Then
			Trace.WriteLine("CryptoUtil::Decrypt - Decryption Error: Invalid key", "Error")
			Return "<error>"
		End If

		ReDim key(Convert.ToInt32(keylist(0)) - 1)
		ReDim encodedintializationvector(Convert.ToInt32(keylist(1)) - 1)

		keylist.CopyTo(KeyHeaderLength, key, 0, key.Length)
		keylist.CopyTo(key.Length + KeyHeaderLength, encodedintializationvector, 0, encodedintializationvector.Length)

		Try
			Dim des As New TripleDESCryptoServiceProvider
			Dim clearText() As Byte
			Dim cipherText() As Byte = Convert.FromBase64String(encryptedtext)
			Dim ms As New MemoryStream
			Dim cs As New CryptoStream(ms, _
			  des.CreateDecryptor(key, encodedintializationvector), _
			  CryptoStreamMode.Write)
			cs.Write(cipherText, 0, cipherText.Length)
			' Closing the CryptoStream flushes the final padded block into ms. ToArray still works
			' on the closed MemoryStream, and the bytes are decoded as UTF-16.
			cs.Close()
			clearText = ms.ToArray()

			Return Encoding.Unicode.GetString(clearText)
		Catch ex As Exception
			Trace.WriteLine("CryptoUtil::Decrypt - Error: " + ex.ToString, "Error")
			Return "<error>"
		End Try
	End Function

End Class
