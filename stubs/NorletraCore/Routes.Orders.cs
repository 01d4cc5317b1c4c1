// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.9.cs to ClientFunctions.11.cs build by hand
// (Orders group), one handler each, sharing the store.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class OrderRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
		};
	}
}
