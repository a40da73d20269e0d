/*
 * Matches files whose name equals a given name exactly.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.File
{
    public class FileHasNameSpecification : Specification<Domain.File>
    {
        private readonly string fileName;

        public FileHasNameSpecification(string fileName)
        {
            // A null name throws ArgumentNullException. An empty name is accepted but matches
            // nothing, because the expression skips files with empty names.
            this.fileName = fileName ?? throw new ArgumentNullException(nameof(fileName));
        }

        public override Expression<Func<Domain.File, bool>> ToExpression()
        {
            return file => !string.IsNullOrEmpty(file.FileName) && file.FileName.Equals(fileName);
        }
    }
}
