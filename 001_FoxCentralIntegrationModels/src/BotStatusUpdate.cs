/*
 * Records a bot's processing status together with the status update request it answers and
 * optional job instance and work item ids. The shorter constructors chain to the four-argument
 * one, passing 0 for any id left out.
 */
using System;
using FoxCentral.Integration.Models.Constants;

namespace FoxCentral.Integration.Models {
    public class BotStatusUpdate {
        public BotStatusUpdate() {
        }

        public BotStatusUpdate(StatusUpdateRequest updateRequest, BotProcessingStatus status) :
            this(updateRequest, status, 0, 0) {
        }

        public BotStatusUpdate(StatusUpdateRequest updateRequest, BotProcessingStatus status, int jobInstanceId) :
            this(updateRequest, status, jobInstanceId, 0) {
        }

        public BotStatusUpdate(StatusUpdateRequest updateRequest, BotProcessingStatus status, int jobInstanceId,
            int workItemId) {
            // Only this constructor rejects a null request; the parameterless one leaves
            // UpdateRequest null, and the setter also accepts null.
            UpdateRequest = updateRequest ?? throw new ArgumentNullException(nameof(updateRequest));
            Status = status;
            JobInstanceId = jobInstanceId;
            WorkItemId = workItemId;
        }

        public BotProcessingStatus Status { get; set; }
        public int JobInstanceId { get; set; }
        public int WorkItemId { get; set; }
        public StatusUpdateRequest UpdateRequest { get; set; }
    }
}
