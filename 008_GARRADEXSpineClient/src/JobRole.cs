/*
 * Holds one job role from a validate reply: the id taken from the element's attribute and the raw
 * text. The constructor splits the raw text into organisation, position and an optional staff
 * group and sub-group, then builds a display string.
 */
using System;
using System.Linq;
namespace GARRADEX.SpineClient
{
    public class JobRole
    {
        public JobRole(string id, string value)
        {
            this.Id = id;
            
            ParseJobRole(value);
        }

        public string Id { get; set; }

        public string Value { get; set; }

        public string Organisation { get; set; }

        public string Position { get; set; }

        public string StaffGroup { get; set; }

        public string StaffSubGroup { get; set; }

        public override string ToString()
        {
            return Value;
        }

        private void ParseJobRole(string rawData)
        {
            string organisation =string.Empty;
            string position = string.Empty;
            string position2 = string.Empty;

            // Example: "Org A, "Grp":"Sub":"Nurse"" gives organisation "Org A". The part after the
            // comma splits into three on ":", giving position "Nurse", StaffGroup "Grp" and
            // StaffSubGroup "Sub". With no comma, organisation and position both stay empty.
            if (rawData.Contains(","))
            {
                organisation = rawData.Substring(0, rawData.IndexOf(",")); 
                position2 = rawData.Substring(rawData.IndexOf(",") + 1);
                position2 = position2.Trim();
                // Text after the comma that has no colon is dropped, so Position stays empty and
                // both staff group properties stay null.
                if (position2.Contains(":"))
                {
                    string[] completePosition = position2.Split(new char[] { ':' });
                    position = completePosition[completePosition.Length - 1].Trim(new char[] { '\"' });
                    if (completePosition.Length > 1)
                    {
                        StaffGroup = completePosition[0].Trim(new char[] { '\"' });
                    }
                    if (completePosition.Length > 2)
                    {
                        StaffSubGroup = completePosition[1].Trim(new char[] { '\"' }); 
                    }
                    
                }
            }

            Organisation = organisation;
            Position = position;
            // Example: organisation "Org A" and position "Nurse" give "Org A ("Nurse")". ToString
            // returns this value.
            Value = string.Format(@"{0} (""{1}"")", Organisation, Position);
        }
    }
}
