// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.5.cs and ClientFunctions.6.cs build by hand
// (Dashboard group), one handler each, sharing the store.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class DashboardRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
		};
	}
}
