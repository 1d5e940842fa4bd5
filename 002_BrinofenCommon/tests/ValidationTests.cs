/*
 * Tests the validation framework through a sample entity, Shift, whose rules come from three
 * places: attributes on properties (Required, CustomRange), a class-level DateCompare between End
 * and Start, and private methods marked ValidationMethod that add results or throw. The tests call
 * IsValid, HasError or HasWarning and then read ValidationResults, and they expect every call to
 * rebuild the results rather than add to them. The collection tests wrap Shift in ValidatableList
 * and in ShiftSet, a keyed collection, and expect one invalid item to make the whole collection
 * invalid. The theories call the range and date attributes' IsValid directly on single values.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using Brinofen.Common.Collections;
using Brinofen.Common.Domain;
using Brinofen.Common.ValidationAttributes;
using Xunit;
using VR = Brinofen.Common.Domain.ValidationResult;

namespace Brinofen.Common.Tests
{
    public class ValidationTests
    {
        [DateCompare("End", DateCompareAttribute.Is.GreaterThan, "Start")]
        public class Shift : ValidatableEntityBase
        {
            [Required(ErrorMessage = "Name required")] public string Name { get; set; }
            /// <summary>
            /// Hours defaults to 5, inside 1..10, so this rule fails only where a test sets Hours
            /// on purpose.
            /// </summary>
            [CustomRange(CustomRangeAttribute.RangeType.Int, 1, 10, "Hours 1-10")] public int Hours { get; set; } = 5;
            public DateTime Start { get; set; } = new DateTime(2000, 1, 1);
            /// <summary>
            /// By default End is one day after Start, so the class-level GreaterThan rule passes
            /// unless a test moves End.
            /// </summary>
            public DateTime End { get; set; } = new DateTime(2000, 1, 2);
            public bool Late;
            /// <summary>
            /// Adds to ValidationResults itself and returns nothing; a warning alone leaves
            /// HasError false, as the HasError_and_HasWarning test expects.
            /// </summary>
            [ValidationMethod] private void CheckLate() { if (Late) ValidationResults.Add(new VR(VR.ResultType.Warning, "late")); }
            public bool Broken;
            /// <summary>
            /// A throw inside a validation method is expected to become one error whose message is
            /// the exception's, here "broken".
            /// </summary>
            [ValidationMethod] private void CheckBroken() { if (Broken) throw new InvalidOperationException("broken"); }
        }

        /// <summary>
        /// Its validation method takes an argument, so it cannot be invoked with none; the tests
        /// expect HasError to report that as an error.
        /// </summary>
        public class Uncallable : ValidatableEntityBase { [ValidationMethod] private void Check(int x) { } }

        public class ShiftSet : ValidatableKeyedCollection<string, Shift>
        {
            protected override string GetKeyForItem(Shift item) { return item.Name; }
        }

        [Fact]
        public void IsValid_lists_every_broken_rule_and_clears_them_on_the_next_run()
        {
            // Three rules fail at once: Name is null, Hours 11 is above 10, and End (1999) is
            // before Start (2000).
            var s = new Shift { Hours = 11, End = new DateTime(1999, 1, 1) };
            Assert.False(s.IsValid());
            // Running twice and still seeing exactly three messages shows that the second run
            // replaced the first run's results instead of adding to them.
            Assert.False(s.IsValid());
            Assert.Equal(new[] { "End is not greater than Start", "Hours 1-10", "Name required" },
                s.ValidationResults.Select(r => r.Message).OrderBy(m => m));
            // Hours 10 passes because the upper bound is inclusive, and End now comes after Start
            // again.
            s.Name = "x"; s.Hours = 10; s.End = new DateTime(2000, 1, 3);
            Assert.True(s.IsValid());
            Assert.Empty(s.ValidationResults);
        }

        [Fact]
        public void HasError_and_HasWarning_do_not_pile_up_results()
        {
            var s = new Shift { Name = "x", Late = true };
            Assert.True(s.HasWarning());
            Assert.False(s.HasError());
            Assert.True(s.HasWarning());
            // Three calls but only one result, because each call starts from an empty list.
            Assert.Single(s.ValidationResults);
        }

        [Fact]
        public void A_validation_method_that_throws_or_cannot_run_is_an_error()
        {
            var s = new Shift { Name = "x", Broken = true };
            Assert.False(s.IsValid());
            Assert.Equal("broken", Assert.Single(s.ValidationResults).Message);
            Assert.True(new Uncallable().HasError());
        }

        [Fact]
        public void Distinct_results_are_not_equal_so_Remove_takes_the_right_one()
        {
            var a = new VR(VR.ResultType.Error, "a");
            var b = new VR(VR.ResultType.Error, "b");
            var list = new List<VR> { a, b };
            // The two results differ only in Message, so equality has to take the message into
            // account; otherwise List.Remove(b) would remove a, the first item it finds equal.
            Assert.NotEqual(a, b);
            list.Remove(b);
            Assert.Same(a, Assert.Single(list));
        }

        [Fact]
        public void Collections_are_invalid_when_an_item_is_invalid()
        {
            var good = new Shift { Name = "good" };
            var bad = new Shift { Name = "bad", Hours = 0 };
            Assert.True(new ValidatableList<Shift> { good }.IsValid());
            Assert.False(new ValidatableList<Shift> { good, bad }.IsValid());
            // Validating the list runs each item's own validation, and the item's results can
            // still be read afterwards.
            Assert.Equal("Hours 1-10", Assert.Single(bad.ValidationResults).Message);
            Assert.False(new ShiftSet { good, bad }.IsValid());
            Assert.True(new ShiftSet { good }.IsValid());
        }

        [Theory]
        [InlineData(CustomRangeAttribute.RangeType.Int, 11, false)]
        [InlineData(CustomRangeAttribute.RangeType.Long, 10L, true)]
        [InlineData(CustomRangeAttribute.RangeType.Decimal, "1", true)]
        [InlineData(CustomRangeAttribute.RangeType.Decimal, 10.01, false)]
        public void CustomRange_is_inclusive_in_the_chosen_type(CustomRangeAttribute.RangeType type, object value, bool valid)
        {
            // Examples: Int 11 is above 10; Long 10 equals the top bound and passes; the string
            // "1" read as a decimal equals the bottom bound; decimal 10.01 is just over 10.
            Assert.Equal(valid, new CustomRangeAttribute(type, 1, 10).IsValid(value));
        }

        [Theory]
        [InlineData("2000-12-31", true)]
        [InlineData("2001-01-01", false)]
        [InlineData(null, false)]
        public void DateRange_is_inclusive(string value, bool valid)
        {
            // The last day of the range passes and the next day fails; a null value counts as
            // invalid rather than being skipped.
            Assert.Equal(valid, new DateRangeAttribute("2000-01-01", "2000-12-31").IsValid(value));
        }

        [Theory]
        [InlineData(DateCompareAttribute.Is.LessThan, false)]
        [InlineData(DateCompareAttribute.Is.LessThanOrEqualTo, true)]
        [InlineData(DateCompareAttribute.Is.GreaterThan, false)]
        [InlineData(DateCompareAttribute.Is.GreaterThanOrEqualTo, true)]
        [InlineData(DateCompareAttribute.Is.EqualTo, true)]
        public void DateCompare_on_equal_dates(DateCompareAttribute.Is comparer, bool valid)
        {
            // End is set equal to Start's default, so only the comparisons that allow equality
            // pass; Name stays null, but only the DateCompare rule runs here.
            var s = new Shift { End = new DateTime(2000, 1, 1) };
            Assert.Equal(valid, new DateCompareAttribute("End", comparer, "Start").IsValid(s));
        }
    }
}
