// The display screen: the queue, kept live through the LineQueueTicketing hub, and the enabled
// adverts in turn.
$(function () {
    var hub = $.connection.LineQueueTicketing;
    var tickets = []; // oldest first

    function render() {
        $('#nowServing').empty().append($.map(tickets, function (t) {
            return t.Status === 'Acquired' ? $('<li class="list-group-item fs-3">')
                .append($('<strong class="me-3">').text(t.TicketNumber), $('<span>').text(t.AcquiredBy)) : null;
        }));
        $('#waiting').empty().append($.map(tickets, function (t) {
            return t.Status === 'InQueue' ? $('<li class="list-inline-item">').text(t.TicketNumber) : null;
        }));
    }

    function without(id) {
        return $.grep(tickets, function (t) { return t.ID !== id; });
    }

    hub.client.queueSync = function (state) {
        tickets = state.NowServing.concat(state.InQueue);
        render();
    };
    hub.client.queueAdded = function (json) {
        var t = JSON.parse(json);
        tickets = without(t.ID).concat([t]);
        render();
    };
    hub.client.queueServing = function (json) {
        var t = JSON.parse(json);
        tickets = $.map(tickets, function (o) { return o.ID === t.ID ? t : o; });
        render();
    };
    hub.client.queueReleased = function (json) {
        tickets = without(JSON.parse(json).ID);
        render();
    };

    function start() {
        $.connection.hub.start().done(function () { hub.server.doFullRefresh(); });
    }
    $.connection.hub.reconnected(function () { hub.server.doFullRefresh(); });
    $.connection.hub.disconnected(function () { setTimeout(start, 5000); });
    start();

    // Each advert shows for its LengthSeconds; after each round the list is taken again.
    var adverts = [], next = 0;
    function showNext() {
        if (next >= adverts.length) {
            $.getJSON('api/adverts').done(function (list) {
                adverts = list;
                next = 0;
                if (list.length === 0) {
                    $('#advert').empty();
                    setTimeout(showNext, 10000);
                } else {
                    showNext();
                }
            }).fail(function () { setTimeout(showNext, 10000); });
            return;
        }
        var advert = adverts[next++];
        var url = 'api/adverts/' + advert.ID;
        var media = advert.DisplayType === 'Video'
            ? $('<video class="w-100" autoplay loop playsinline>').prop('muted', true).attr('src', url)
            : $('<img class="img-fluid" alt="">').attr('src', url);
        $('#advert').empty().append(media);
        setTimeout(showNext, Math.max(advert.LengthSeconds, 1) * 1000);
    }
    showNext();
});
