/*
 * Adapts an imported project model to IImportedProjectDto. Every string property goes through the
 * Truncate extension with a fixed per-property argument, while the int? and Guid values pass
 * through unchanged. Each getter calls Truncate on the current model value at read time, so no
 * shortened copy is stored.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedProject;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Types.Extensions.String.Truncate;

namespace ZalsaLio.Services.ImportedProject
{
    public class ImportedProjectDto : IImportedProjectDto
    {
        private readonly IImportedProjectModel _model;

        /// <summary>
        /// CodeOfProject uses 10, the smallest argument after ChartOfAccountsType's 8.
        /// </summary>
        public string CodeOfProject { get { return _model.CodeOfProject.Truncate(10); } }

        public int? Company
        {
            get { return _model.Company; }
        }

        public string Name
        {
            get { return _model.Name.Truncate(50); }
        }

        /// <summary>
        /// The three project dates are strings, not DateTime values, and each goes through Truncate
        /// with 20; no date parsing happens here.
        /// </summary>
        public string DateOfBeginning
        {
            get { return _model.DateOfBeginning.Truncate(20); }
        }

        public string DateOfEnd
        {
            get { return _model.DateOfEnd.Truncate(20); }
        }

        public string DateOfClosure
        {
            get { return _model.DateOfClosure.Truncate(20); }
        }

        public string ResponsibleOfProject 
        {
            get { return _model.ResponsibleOfProject.Truncate(20); }
        }

        /// <summary>
        /// CustomerNumber and OurOrderNumber use 16, CustomerName uses 50 and CustomerOrderNumber
        /// uses 25.
        /// </summary>
        public string CustomerNumber 
        {
            get { return _model.CustomerNumber.Truncate(16); }
        }

        public string CustomerName 
        {
            get { return _model.CustomerName.Truncate(50); }
        }

        public string OurOrderNumber 
        {
            get { return _model.OurOrderNumber.Truncate(16); }
        }

        public string CustomerOrderNumber
        {
            get { return _model.CustomerOrderNumber.Truncate(25); }
        }

        public string CustomerReferenceName 
        {
            get { return _model.CustomerReferenceName.Truncate(20); }
        }

        public string Telephone 
        {
            get { return _model.Telephone.Truncate(20); }
        }

        public string Fax 
        {
            get { return _model.Fax.Truncate(20); }
        }

        /// <summary>
        /// The two workplace notes use 35, and Note1 to Note4 each use 60, the largest argument in
        /// this DTO.
        /// </summary>
        public string NoteAboutWorkplace
        {
            get { return _model.NoteAboutWorkplace.Truncate(35); }
        }

        public string NoteAboutWorkplace2 
        {
            get { return _model.NoteAboutWorkplace2.Truncate(35); }
        }

        public string Note1 
        {
            get { return _model.Note1.Truncate(60); }
        }

        public string Note2 
        {
            get { return _model.Note2.Truncate(60); }
        }

        public string Note3 
        {
            get { return _model.Note3.Truncate(60); }
        }

        public string Note4
        {
            get { return _model.Note4.Truncate(60); }
        }

        public string ChartOfAccountsType 
        {
            get { return _model.ChartOfAccountsType.Truncate(8); }
        }

        public int? Closed
        {
            get { return _model.Closed; }
        }

        /// <summary>
        /// GuidId is a plain Guid, not Guid?, so this DTO can never report a missing project id as
        /// null.
        /// </summary>
        public Guid GuidId
        {
            get { return _model.GuidId; }
        }

        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }

        /// <summary>
        /// No null check is made on the model; a null fails only on the first property read.
        /// </summary>
        public ImportedProjectDto(IImportedProjectModel model)
        {
            _model = model;
        }
    }
}
