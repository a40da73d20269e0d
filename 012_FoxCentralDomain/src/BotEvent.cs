/*
 * Ties one FoxEvent to a bot and a job instance and classifies it by BotEventType; the three
 * foreign keys are non-nullable ints, and FoxEvent itself is marked Required.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public class BotEvent
    {
        public int Id { get; set; }

        [Required]
        public FoxEvent FoxEvent { get; set; }

        public int FoxEventId { get; set; }

        public Bot Bot { get; set; }
        public int BotId { get; set; }

        [DisplayName("Type")]
        public BotEventType BotEventType { get; set; }

        public JobInstance JobInstance { get; set; }
        public int JobInstanceId { get; set; }
    }
}
