/*
 * Holds the fields for a person search. The constructor turns null optional values into empty
 * strings, and Department and Project are always empty because only the constructor can set them.
 */
using Aras.Server;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
	public class SearchCriteria
	{
		public SearchCriteria(string company, string location, string firstName, string lastName, string email, string phone)
		{
			// Company is taken as given with no null substitution, so it stays null if the caller
			// passes null.
			Company = company;
			Department = string.Empty;
			Project = string.Empty;
			Location = location ?? string.Empty;
			FirstName = firstName ?? string.Empty;
			LastName = lastName ?? string.Empty;
			Email = email ?? string.Empty;
			Phone = phone ?? string.Empty;
		}

		public string Company { get; set; }
		public string Department { get; private set; }
		public string Project { get; private set; }
		public string Location { get; set; }
		public string FirstName { get; set; }
		public string LastName { get; set; }
		public string Email { get; set; }
		public string Phone { get; set; }
	}
}
