// Chat page script (Chat.aspx; Default.aspx uses its list of operators): _LSCHAT holds the visitor
// and the department's operators, fewest chats first, and talks to Service.aspx.
var _LSCHAT = {
    UserKey: '',
    DisplayName: '',
    EncKey: '',
    supportUsers: [],
    operator: null,
    ended: false,
    queue: null,

    addSupportUser: function (userKey, departmentId) {
        this.supportUsers.push({ UserKey: userKey, DepartmentID: departmentId });
    },

    // calls done with the keys of the users who are online
    onlineUsers: function (sessionKey, done) {
        $.getJSON('Service.aspx', { type: 102, sessionkey: sessionKey }, function (users) {
            done($.map(users, function (u) { return u.UserKey; }));
        });
    },

    // posts to Service.aspx one after another, so that the operator gets the messages in order
    service: function (type, data) {
        var post = $.post.bind($, 'Service.aspx?type=' + type, $.extend({ sessionkey: this.EncKey }, data));
        this.queue = $.when(this.queue).then(post, post);
        return this.queue;
    },

    show: function (line) {
        $('<div/>').text(line).appendTo('#transcript');
    },

    init: function () {
        var self = this;
        $(function () {
            self.onlineUsers(self.EncKey, function (keys) {
                self.operator = $.grep(self.supportUsers, function (s) { return $.inArray(s.UserKey, keys) >= 0; })[0];
                if (!self.operator) {
                    self.show('No operator is online now. Please try again later.');
                    return;
                }
                self.service(202, { touser: self.operator.UserKey });
                self.send($('#Question').val());
                $('#chat').show();
                $('#sendForm').submit(function () {
                    self.send($('#message').val());
                    $('#message').val('');
                    return false;
                });
                $('#buzz').click(function () { self.service(15, { touser: self.operator.UserKey }); });
                $('#end').click(function () { self.end(); });
                setInterval(function () { if (!self.ended) { self.service(16); } }, 60000);
                $(window).on('pagehide', function () { self.end(); });
            });
        });
    },

    send: function (message) {
        if (!message || this.ended) { return; }
        this.service(0, { touser: this.operator.UserKey, message: message, userkey: this.UserKey, departmentid: this.operator.DepartmentID });
        this.show(this.DisplayName + ': ' + message);
    },

    end: function () {
        if (this.ended) { return; }
        this.ended = true;
        navigator.sendBeacon('Service.aspx?type=10&' + $.param({ sessionkey: this.EncKey, userkey: this.UserKey, touser: this.operator.UserKey }));
        $('#chat :input').prop('disabled', true);
        this.show('The chat has ended.');
    }
};
