using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region INonTransparentBackupRedundancyAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in NonTransparentBackupRedundancyType.
	/// </summary>
	public interface INonTransparentBackupRedundancyAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Failover.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the NonTransparentBackupRedundancyModel type.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> FailoverAsync(
			RequestContext context,
			NonTransparentBackupRedundancyModel model,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region INonTransparentBackupRedundancyMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in NonTransparentBackupRedundancyType.
	/// </summary>
	public interface INonTransparentBackupRedundancyMethods
	{
		#region Methods
		/// <summary>
		/// Failover.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the NonTransparentBackupRedundancyModel type.</param>
		StatusCode Failover(
			RequestContext context,
			NonTransparentBackupRedundancyModel model);
		#endregion
	}
	#endregion
}
