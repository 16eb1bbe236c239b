using System.ServiceModel;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;



namespace System.ServiceModel.Security
{
	/// <summary>
	/// Specifies which <see cref="T:System.ServiceModel.Security.SecurityAlgorithmSuite" /> is used for the operation when
	/// using Message Security.
	/// </summary>
	public enum SecurityAlgorithmSuite
	{
		/// <summary>
		/// The Basic128Rsa15 suite.
		/// </summary>
		Basic128Rsa15 = 1,

		/// <summary>
		/// The Basic256 suite specifies the following algorithms:
		/// <list type="bullet">
		///	<item>Default Digest algorithm - SHA1</item>
		///	<item>Default Encryption algorithm - AES256</item>
		///	<item>Default Symmetric Key Wrap algorithm - AES256KeyWrap</item>
		///	<item>Default Asymmetric Key wrap algorithm - RSA OAEP</item>
		///	<item>Default Asymmetric Signature algorithm - RSA-SHA1</item>
		///	<item>Default Key Derivation algorithm - P-SHA1</item>
		///	<item>Minimum Asymmetric Key length - 1024 bits</item>
		///	<item>Maximum Asymmetric Key length - 4096 bits</item>
		///	<item>Minimum Symmetric Key length - 192 bits</item>
		///	<item>Maximum Symmetric Key length - 256 bits</item>
		///	<item>Symmetric Signature - HmacSha1.</item>
		/// </list>
		/// </summary>
		Basic256 = 2,

		/// <summary>
		/// The Basic256Sha256 suite specifies the following algorithms:
		/// <list type="bullet">
		///	<item>Default Digest algorithm - SHA256</item>
		///	<item>Default Encryption algorithm - AES256</item>
		///	<item>Default Symmetric Key Wrap algorithm - AES256KeyWrap</item>
		///	<item>Default Asymmetric Key wrap algorithm - RSA OAEP</item>
		///	<item>Default Asymmetric Signature algorithm - RSA-SHA256</item>
		///	<item>Default Key Derivation algorithm - P-SHA256</item>
		///	<item>Minimum Asymmetric Key length - 1024 bits</item>
		///	<item>Maximum Asymmetric Key length - 4096 bits</item>
		///	<item>Minimum Symmetric Key length - 192 bits</item>
		///	<item>Maximum Symmetric Key length - 256 bits</item>
		///	<item>Symmetric Signature - HmacSha256.</item>
		/// </list>
		/// </summary>
		Basic256Sha256 = 3,

		/// <summary>
		/// The default suite.
		/// </summary>
		Default = 0,
	}
}
