/*
 * Matches projects whose attached File has a name equal to a given string.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.Project
{
    public class ProjectHasFileWithNameSpecification : Specification<FoxCentral.Domain.Project>
    {
        readonly string fileName;

        public ProjectHasFileWithNameSpecification(string fileName)
        {
            // Only null is rejected; an empty or whitespace name is stored but never matches,
            // because blank file names are excluded first.
            if (fileName == null) throw new ArgumentNullException(nameof(fileName));

            this.fileName = fileName;
        }

        /// <summary>
        /// The null and blank checks short-circuit before Equals, so a project without a file gives
        /// false.
        /// </summary>
        public override Expression<Func<FoxCentral.Domain.Project, bool>> ToExpression() =>
            (project) =>
                project.File != null &&
                !string.IsNullOrWhiteSpace(project.File.FileName) &&
                project.File.FileName.Equals(fileName);
    }
}
