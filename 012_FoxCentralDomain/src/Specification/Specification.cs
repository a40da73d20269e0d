/*
 * Specification<T> keeps a rule as an expression tree, so the same rule can run in memory or go to
 * a query provider. And joins two rules into one lambda that has a single parameter. The implicit
 * conversions let a specification be passed wherever an Expression or a Func is expected.
 */
using System;
using System.Linq.Expressions;

namespace FoxCentral.Specification
{
    /// <summary>
    /// Base of the domain's specifications: a rule held as an expression, usable in queries
    /// (implicit conversion to Expression) and against a single object (IsSatisfiedBy).
    /// </summary>
    public abstract class Specification<T>
    {
        public abstract Expression<Func<T, bool>> ToExpression();

        public bool IsSatisfiedBy(T entity)
        {
            // The expression is rebuilt and compiled again on every call; nothing is cached.
            return ToExpression().Compile()(entity);
        }

        public Specification<T> And(Specification<T> other)
        {
            return new AndSpecification(this, other);
        }

        public static implicit operator Expression<Func<T, bool>>(Specification<T> specification)
        {
            return specification.ToExpression();
        }

        public static implicit operator Func<T, bool>(Specification<T> specification)
        {
            return specification.IsSatisfiedBy;
        }

        private sealed class AndSpecification : Specification<T>
        {
            private readonly Specification<T> left;
            private readonly Specification<T> right;

            public AndSpecification(Specification<T> left, Specification<T> right)
            {
                this.left = left;
                this.right = right;
            }

            public override Expression<Func<T, bool>> ToExpression()
            {
                var leftExpression = left.ToExpression();
                var rightExpression = right.ToExpression();
                // The right body is rewritten to use the left parameter. For example, x => x.A and
                // y => y.B become x => x.A && x.B. Without this, y would be out of scope in the
                // combined lambda.
                var rightBody = new ParameterReplacer(rightExpression.Parameters[0], leftExpression.Parameters[0]).Visit(rightExpression.Body);
                // AndAlso short-circuits, so the right rule is only evaluated when the left one
                // holds.
                return Expression.Lambda<Func<T, bool>>(Expression.AndAlso(leftExpression.Body, rightBody), leftExpression.Parameters);
            }
        }

        private sealed class ParameterReplacer : ExpressionVisitor
        {
            private readonly ParameterExpression from;
            private readonly ParameterExpression to;

            public ParameterReplacer(ParameterExpression from, ParameterExpression to)
            {
                this.from = from;
                this.to = to;
            }

            protected override Expression VisitParameter(ParameterExpression node)
            {
                // Only that exact parameter instance is swapped; any other parameter is visited
                // unchanged.
                return node == from ? to : base.VisitParameter(node);
            }
        }
    }
}
