/*
 * Reports, for each customer, every charge whose ContractId does not parse to the id of a
 * workorder in the list given at construction, and tags each report with the customer's company
 * name and the charge's service name.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices
{
    /// <summary>
    /// Finds charges whose ContractId matches no known workorder id.
    /// </summary>
    public class WorkorderValidator
    {
        private readonly List<Workorder> _workorders;

        public WorkorderValidator(List<Workorder> workorders)
        {
            _workorders = workorders;
        }

        public List<WorkorderValidationError> Validate(Customer[] customers)
        {
            List<WorkorderValidationError> errorList = new List<WorkorderValidationError>();
            foreach (var customer in customers)
            {
                // A ContractId that fails int.TryParse is compared as 0, so it is flagged unless
                // some workorder has id 0; an empty workorder list flags every charge.
                errorList.AddRange(customer.Charges.Where(charge => 
                _workorders.All(x => x.Id != (int.TryParse(charge.ContractId, out var workorderId) ? workorderId : 0)))
                    .Select(charge => new WorkorderValidationError() { 
                        Company = customer.CompanyName,
                        ServiceName = charge.ServiceName
                    }));
            }
            return errorList;
        }


    }

}
