// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.7.cs and ClientFunctions.8.cs build by hand
// (Clubs group), one handler each, sharing the store.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class ClubRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
		};
	}
}
