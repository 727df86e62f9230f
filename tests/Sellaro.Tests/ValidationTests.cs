/*
 * Tests ValidationProvider in both modes chosen by Using.NewUi, plus the filename rules. Order
 * fails checks from three sources at once: data annotation attributes,
 * IValidatableObject.Validate, and a ProblemBuilder problem through IValidator. With NewUi on,
 * every issue is collected and thrown together; with it off, only the ProblemBuilder problems are
 * thrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using Sellaro.Validation;
using Sellaro.Validation.Utilities;
using Xunit;
using ValidationException = Sellaro.Validation.ValidationException;

namespace Sellaro.Tests
{
    public class ValidationTests
    {
        /// <summary>
        /// Problem type whose summary text is "Out of stock"; it is also placed on Quantity as an
        /// attribute.
        /// </summary>
        public class OutOfStock : ValidationProblem
        {
            public OutOfStock() : base("Out of stock") { }
        }

        private class Order : IValidatableObject, IValidator
        {
            [Range(1, 10)]
            [OutOfStock]
            public int Quantity { get; set; }

            [Filename]
            public string ExportFile { get; set; }

            /// <summary>
            /// Adds one result naming Quantity when Quantity is above 5.
            /// </summary>
            public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
            {
                if (Quantity > 5)
                    yield return new ValidationResult("Too many for one till", new[] { "Quantity" });
            }

            public ProblemBuilder Validate(ProblemBuilder pb)
            {
                // Adds an OutOfStock problem for this order only when Quantity is above 8.
                return pb.Problem<OutOfStock>(this, Quantity > 8);
            }
        }

        [Fact]
        public void NewValidationCollectsAttributeValidatableAndProblemIssuesAndThrowsThemTogether()
        {
            // Quantity 20 fails the range, the above-5 rule and the above-8 problem, and the slash
            // fails the filename rule: four issues in all.
            var order = new Order { Quantity = 20, ExportFile = "a/b.csv" };
            var provider = ValidationProvider.PerContextInstance;
            // Switches the shared mode on; the finally block puts it back so the other test runs
            // in the old mode.
            Using.NewUi = true;
            try
            {
                Assert.False(provider.Validate(order));
                var thrown = Assert.Throws<ValidationException>(() => provider.ThrowIfInvalid());
                Assert.StartsWith("Problems: ", thrown.Message);

                var issues = thrown.GetValidationIssues(order).ToList();
                Assert.Equal(4, issues.Count);
                Assert.Contains(issues, i => i.ErrorMessage.Contains("between 1 and 10"));
                Assert.Contains(issues, i => i.MemberNames.Single() == "ExportFile");
                Assert.Contains(issues, i => i.ErrorMessage == "Too many for one till");
                Assert.Contains(issues, i => i.ErrorMessage == "Out of stock" && i.MemberNames.Single() == "Quantity");

                List<ValidationIssue> raised = null;
                ValidationFailedEvent handler = found => raised = found.ToList();
                provider.ValidationFailed += handler;
                // Handlers receive the same four issues that the exception carries.
                provider.RaiseValidationEvents(thrown);
                provider.ValidationFailed -= handler;
                Assert.Equal(4, raised.Count);
                // No pending problems remain at this point, so this call must not throw.
                provider.ThrowIfInvalid();
            }
            finally
            {
                Using.NewUi = false;
            }
        }

        [Fact]
        public void OldValidationThrowsOnlyTheProblems()
        {
            var provider = ValidationProvider.PerContextInstance;
            // Quantity 7 fails only the above-5 rule, which makes Validate return false, yet the
            // old mode throws nothing for it.
            Assert.False(provider.Validate(new Order { Quantity = 7, ExportFile = "ok.csv" }));
            provider.ThrowIfInvalid();

            // Quantity 9 trips the OutOfStock problem, and that is the only item the old mode
            // throws.
            provider.Validate(new Order { Quantity = 9 });
            var thrown = Assert.Throws<ValidationException>(() => provider.ThrowIfInvalid());
            Assert.IsType<OutOfStock>(Assert.Single(thrown.Problems));
            Assert.Equal("Problems: Out of stock", thrown.Message);
        }

        [Fact]
        public void FilenamesRejectPathCharactersAndLongNames()
        {
            Assert.True(FilenameValidator.IsValid("till 1 receipts.txt"));
            Assert.False(FilenameValidator.IsValid("a/b.txt"));
            Assert.False(FilenameValidator.IsValid("a,b.txt"));
            // 101 characters is over the length limit.
            Assert.False(FilenameValidator.IsValid(new string('x', 101)));
            // Null is an error rather than a false result.
            Assert.Equal("filename", Assert.Throws<ArgumentNullException>(() => FilenameValidator.IsValid(null)).ParamName);
            Assert.True(FilenameValidator.IsGuidFilname(Guid.NewGuid() + ".tar.gz"));
            Assert.False(FilenameValidator.IsGuidFilname("receipt.txt"));
            // The attribute form rejects null unless AllowNull is set.
            Assert.False(new FilenameAttribute().IsValid(null));
            Assert.True(new FilenameAttribute { AllowNull = true }.IsValid(null));
        }
    }
}
