/*
 * SympaHR REST client built on RestApiCaller. It fetches the employee list with HTTP Basic
 * authentication built from the stored username and password. GetEmployees reads the OData wrapper
 * and returns only the records that carry an employee number.
 */
using Melroro.Tools.RestApi;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.ExternalSync.SympaHr.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.ExternalSync.SympaHr.Interfaces;

namespace ZalsaLio.ExternalSync.SympaHr
{
    public class SympaHrApi : RestApiCaller, ISympaHrApi
    {
        private readonly string _sympaUsername;
        private readonly string _sympaPassword;

        public SympaHrApi(string baseUrl, string username, string password) : base(baseUrl)
        {
            _sympaUsername = username;
            _sympaPassword = password;
        }

        /// <summary>
        /// Rebuilt on each access. It joins username and password with a colon, UTF-8 encodes the
        /// result and Base64 encodes it into a Basic header value.
        /// </summary>
        private IAuthorization Authorization
        {
            get
            {
                var authString = $"{_sympaUsername}:{_sympaPassword}";

				var encoding = new System.Text.UTF8Encoding();

				var credentialString = Convert.ToBase64String(encoding.GetBytes(authString));

				return new HeaderAuthorization("Basic", credentialString);
			}
		}

        public IEnumerable<Employee> GetEmployees()
        {
            var response = GetData<EmployeeModel>(new GetRequest(string.Empty, Authorization));

            // Records without an employee number are dropped here, so the imports never see a null
            // number from this client.
            return response.Value
                .Where(x => x.EmployeeNumber.HasValue)
                .ToList();
        }
    }
}
