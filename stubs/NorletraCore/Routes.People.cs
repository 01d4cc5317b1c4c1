// Stand-in for the NorletraCore API: the routes that GallaLia's tests call (People group), one handler each, sharing the store.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class PeopleRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
		};
	}
}
