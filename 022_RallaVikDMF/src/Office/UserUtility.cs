/*
 * Gives SharePoint ids to people selected in user fields who do not have one yet, marked by Id -1.
 * It collects all such people, sends them to the service in one EnsureUsers call, writes the
 * returned ids back by matching on LoginName, and recomputes DisplayValue for each field that
 * changed. No service call is made when nobody needs an id.
 */
using System.Collections.Generic;
using RallaVik.DMF.ServiceProxy;
using DMFUtilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Office
{
    class UserUtility
    {
        internal static void EnsureUsersInSharePoint(List<FieldValue> fieldValues, string webServiceUrl, Server server)
        {
            var usersThatNeedUpdate = GetUsersThatNeedUpdate(fieldValues);

            if (usersThatNeedUpdate.Count == 0)
                return;

            var updatedUsers = EnsureUsersExistOnServer(usersThatNeedUpdate, webServiceUrl, server);

            UpdateUsersCollection(fieldValues, updatedUsers);
        }

        /// <summary>
        /// The same person selected in two fields is added twice, because the list is not
        /// de-duplicated.
        /// </summary>
        private static List<miveRenPersonOrGroup> GetUsersThatNeedUpdate(List<FieldValue> fieldValues)
        {
            var usersThatNeedUpdate = new List<miveRenPersonOrGroup>();

            foreach (var fieldValue in fieldValues)
            {
                if (!IsUserField(fieldValue))
                    continue;

                foreach (var selectedPerson in fieldValue.SelectedPeople)
                {
                    if (selectedPerson.Id != -1) 
                        continue;

                    usersThatNeedUpdate.Add(selectedPerson);
                }
            }
            return usersThatNeedUpdate;
        }

        private static List<miveRenPersonOrGroup> EnsureUsersExistOnServer(List<miveRenPersonOrGroup> users, string webServiceUrl, Server server)
        {
            var client = new DMFServiceClient(webServiceUrl, server);

            // The list is sent as serialized XML, and the response's outer XML is deserialized
            // back into a list of people.
            var response = client.EnsureUsers(Serializer.SerializeToXmlElement(users));

            return (List<miveRenPersonOrGroup>)Serializer.DeSerializeXml(response.OuterXml, typeof(List<miveRenPersonOrGroup>));
        }

        private static void UpdateUsersCollection(List<FieldValue> fieldValues, List<miveRenPersonOrGroup> users)
        {
            foreach (var fieldValue in fieldValues)
            {
                if (!IsUserField(fieldValue))
                    continue;

                var update = false;
                foreach (var selectedPerson in fieldValue.SelectedPeople)
                {
                    if(selectedPerson.Id != -1)
                        continue;

                    // Matches on exact, case-sensitive LoginName equality against the returned
                    // list.
                    var user = users.Find(x => x.LoginName == selectedPerson.LoginName);
                        selectedPerson.Id = user.Id; 
                        update = true;
                }

                // Only fields where at least one person received an id have DisplayValue rebuilt,
                // using the same format SpProperty_User writes to the custom property.
                if (update)
                {
                    fieldValue.DisplayValue = SpProperty_User.GetDisplayValue(fieldValue);
                }
            }
        }        

        private static bool IsUserField(FieldValue fieldValue)
        {
            // Uses BaseType, not Type, so field types that derive from the user types are also
            // included.
            return fieldValue.Field.BaseType == "User" || fieldValue.Field.BaseType == "UserMulti";
        }
    }
}
