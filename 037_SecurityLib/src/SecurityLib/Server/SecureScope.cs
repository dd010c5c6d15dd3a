using System;
using System.Security.Principal;
using System.Threading;
using Seer.BaseLibCS;

namespace SecurityLib.Server
{
	/// <summary>Runs the code of a using block as the principal of the token (the system user's token is made on first use).</summary>
	internal sealed class SecureScope : IDisposable
	{
		private readonly IPrincipal m_previous;

		public SecureScope(Guid tokenId)
		{
			m_previous = Thread.CurrentPrincipal;
			var manager = CSecurityManager.GetSecurityManager();
			SeerPrincipal principal;
			try
			{
				principal = manager.GetPrincipal(tokenId);
			}
			catch (TokenNotFoundException) when (tokenId == new SystemToken().TokenID)
			{
				manager.GetTokenId(CSecurityManagerBase.SYSTEM_USERNAME);
				principal = manager.GetPrincipal(tokenId);
			}
			Thread.CurrentPrincipal = principal;
		}

		public void Dispose()
		{
			Thread.CurrentPrincipal = m_previous;
		}
	}
}
