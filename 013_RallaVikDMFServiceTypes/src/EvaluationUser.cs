/*
 * Serializable record of one evaluation user: ids, tenant, product code, personal and organisation
 * details, and product information.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    [Serializable]
    public class EvaluationUser
    {
        public Guid Id { get; set; }
        public Guid TenantId { get; set; }
        public string ProductCode { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string OrganizationName { get; set; }
        public string Email { get; set; }
        public ProductInfo ProductInfo { get; set; }
    }
}
