/*
 * Keeps one imported project row per company and project code. Import overwrites all descriptive
 * fields from the DTO, DeleteAll removes a company's rows apart from those whose int_nodelete is
 * 1, and GetGuidId returns the guid stored for a project code. Every method works in its own
 * short-lived database context.
 */
using ZalsaLio.Core.Infrastructure.ImportedProject;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedProject
{
    public class ImportedProjectRepository : IImportedProjectRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedProjectRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public bool Import(IImportedProjectDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Company plus project code is the match key. Both are written only when the row
                // is created and are not changed afterwards.
                var item =
                    context.imported_project.FirstOrDefault(p => p.int_company == dto.Company && p.str_code_of_project == dto.CodeOfProject);

                if (item == null)
                {
                    item = new EntityFramework.imported_project();
                    item.int_company = dto.Company;
                    item.str_code_of_project = dto.CodeOfProject;
                    // The creation time is stamped once, while time_modified below changes on each
                    // import.
                    item.time_created = DateTime.Now;
                }

                item.str_name = dto.Name;
                // The beginning, end and closure dates are copied as strings with no parsing or
                // validation.
                item.str_date_of_beginning = dto.DateOfBeginning;
                item.str_date_of_end = dto.DateOfEnd;
                item.str_date_of_closure = dto.DateOfClosure;
                item.str_responsible_of_project = dto.ResponsibleOfProject;
                item.str_customer_number = dto.CustomerNumber;
                item.str_customer_name = dto.CustomerName;
                item.str_our_order_number = dto.OurOrderNumber;
                item.str_customer_order_number = dto.CustomerOrderNumber;
                item.str_customer_reference_name = dto.CustomerReferenceName;
                item.str_telephone = dto.Telephone;
                item.str_fax = dto.Fax;
                item.str_note_about_workplace = dto.NoteAboutWorkplace;
                item.str_note_about_workplace2 = dto.NoteAboutWorkplace2;
                item.str_note1 = dto.Note1;
                item.str_note2 = dto.Note2;
                item.str_note3 = dto.Note3;
                item.str_note4 = dto.Note4;
                item.str_chart_of_accounts_type = dto.ChartOfAccountsType;
                item.int_closed = dto.Closed;
                item.time_modified = DateTime.Now;
                item.guid_id = dto.GuidId;
                item.int_nodelete = dto.NoDelete;

                // A zero id marks the entity just built above, so it is inserted. A loaded row is
                // marked Modified, so every column is written back.
                context.Entry(item).State = item.id == 0
                    ? System.Data.Entity.EntityState.Added
                    : System.Data.Entity.EntityState.Modified;

                context.SaveChanges();
                // The result is true whenever SaveChanges returns; a failure comes out as an
                // exception, not as false.
                return true;
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                context.DeleteWhere<EntityFramework.imported_project>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }

        public Guid? GetGuidId(IProjectGuidIdDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // This throws if more than one row shares the company and project number, and it
                // returns the default value if none does.
                return context.imported_project.Where(p =>
                        p.int_company == dto.CompanyId &&
                        p.str_code_of_project == dto.ProjectNumber)
                    .Select(c => c.guid_id)
                    .SingleOrDefault();
            }
        }
    }
}
