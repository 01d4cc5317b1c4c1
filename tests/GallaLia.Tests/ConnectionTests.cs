using System.Net;
using System.Threading.Tasks;
using GallaLia.Exceptions;
using Xunit;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class ConnectionTests
	{
		readonly CoreStandIn _core;
		public ConnectionTests(CoreStandIn core) => _core = core;

		[Fact]
		public async Task TokenIsIssuedForTheSiteCredentialsAndIsValid()
		{
			var info = _core.Connect();

			Assert.False(string.IsNullOrEmpty(info.securityToken));
			Assert.True(ClientFunctions.isUp(info));
			Assert.True(ClientFunctions.IsTokenValid(info, info.securityToken));
			Assert.False(ClientFunctions.IsTokenValid(info, "not-a-token"));
			// The token under the "Token" key of GetStoreLoginToken's result must also pass
			// IsTokenValid with the same connection details.
			Assert.True(ClientFunctions.IsTokenValid(info, (await SystemFunctions.GetStoreLoginToken(info))["Token"]));
		}

		[Fact]
		public void WrongPasswordGivesDatastoreAuthException()
		{
			var info = new NetworkInfo { baseUrl = _core.BaseUrl, userName = CoreStandIn.Username, userPassword = "wrong", partnerId = CoreStandIn.PartnerId };

			// GetSecurityToken lets the raw WebException through, whereas the data call below,
			// made with the same bad password, turns the refusal into DatastoreAuthException.
			var refused = Assert.Throws<WebException>(() => ClientFunctions.GetSecurityToken(info));
			Assert.Equal(HttpStatusCode.Unauthorized, ((HttpWebResponse)refused.Response).StatusCode);
			Assert.Throws<DatastoreAuthException>(() => People.ExtendedPupilFunctions.GetMedicalConditions(info, "P1001"));
		}

		[Fact]
		public void UnknownIdGivesDatastoreInternalExceptionWithTheServersMessage()
		{
			var info = _core.Connect();

			var error = Assert.Throws<DatastoreInternalException>(() => People.ExtendedPupilFunctions.GetMedicalConditions(info, "no-such-person"));
			// The server's error text names the ID it could not find, and that text reaches the
			// exception's Message.
			Assert.Contains("no-such-person", error.Message);
		}
	}
}
