// Stand-in for the NorletraCore API: the requests that GallaLia's ClientFunctions.cs to ClientFunctions.4.cs build by hand
// (Pupils group), one handler each, sharing the store.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class PupilRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
		};
	}
}
