/*
 * Matches files whose name is null or empty; names made only of whitespace do not count as blank.
 */
using System;
using System.Linq.Expressions;
using FoxCentral.Specification;

namespace FoxCentral.Domain.Specifications.File
{
    public class FileNameIsBlankSpecification : Specification<Domain.File>
    {
        public override Expression<Func<Domain.File, bool>> ToExpression()
        {
            return file => string.IsNullOrEmpty(file.FileName);
        }
    }
}
