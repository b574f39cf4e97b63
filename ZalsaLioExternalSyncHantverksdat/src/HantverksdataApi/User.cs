/*
 * Signed-in user profile from the authentication reply, with a nested group, company and endpoint,
 * plus lists of properties, applications, features and companies.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
    public class User
    {
	    public int userDbId { get; set; }
	    public DateTime timestampUTC { get; set; }
	    /// <summary>
	    /// Key under which ChangeSubdivision stores its cached reply.
	    /// </summary>
	    public string userId { get; set; }
	    public string userName { get; set; }
	    public string authHash { get; set; }
	    public bool hasImage { get; set; }
	    /// <summary>
	    /// Sent as CompanyId when ChangeSubdivision builds the new context.
	    /// </summary>
	    public int companyId { get; set; }
	    public int endpointId { get; set; }
	    public int groupId { get; set; }
	    public string phoneNumber { get; set; }
	    public Group group { get; set; }
	    public Company company { get; set; }
	    public Endpoint endpoint { get; set; }
	    public List<Property> properties { get; set; }
	    public List<Application> applications { get; set; }
	    public List<Feature> features { get; set; }
	    public List<Company> companies { get; set; }

    }
}
