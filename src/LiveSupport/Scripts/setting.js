// Page script of Setting.aspx: the settings and the departments, through AjaxRequest.aspx.
$(function () {
    function ajax(mode, data, done) {
        $.post('AjaxRequest.aspx?mode=' + mode, data || {}, done, 'json');
    }

    function loadSettings() {
        ajax('grouplist', null, function (groups) {
            var select = $('#LiveUserGroupKey').empty();
            $.each(groups.Result || [], function (i, g) {
                select.append($('<option/>').val(g.GroupKey).text(g.GroupName));
            });
            ajax('settinglist', null, function (settings) {
                $.each(settings.Result || [], function (i, s) { $('#' + s.Name).val(s.Value); });
            });
        });
    }

    function loadDepartments() {
        ajax('depatmentlist', null, function (r) {
            var body = $('#departmentList tbody').empty();
            $.each(r.Result || [], function (i, d) {
                var names = $.map(d.DepartmentUsers, function (u) { return u.DisplayName; }).join(', ');
                $('<tr/>')
                    .append($('<td/>').text(d.DepartmentName))
                    .append($('<td/>').text(names))
                    .append($('<td/>')
                        .append($('<a href="#" class="edit">Edit</a>').data('id', d.DepartmentID)).append(' ')
                        .append($('<a href="#" class="delete">Delete</a>').data('id', d.DepartmentID)))
                    .appendTo(body);
            });
        });
    }

    function resetDepartment() {
        $('#id').val(0);
        $('#DepartmentName').val('');
        $('#searchablems2side__dx').val([]);
        $('#departmentError').text('');
    }

    ajax('userslist', null, function (users) {
        var select = $('#searchablems2side__dx').empty();
        $.each(users.Result || [], function (i, u) {
            select.append($('<option/>').val(u.UserKey).text(u.DisplayName));
        });
    });
    loadSettings();
    loadDepartments();

    $('#settingForm').submit(function () {
        ajax('savesetting', $(this).serialize(), function (r) {
            $('#settingError').text(r.Error || 'Saved');
        });
        return false;
    });

    $('#departmentForm').submit(function () {
        ajax('savedepartment', $(this).serialize(), function (r) {
            $('#departmentError').text(r.Error);
            if (!r.Error) { resetDepartment(); }
            loadDepartments();
        });
        return false;
    }).on('reset', function () {
        resetDepartment();
        return false;
    });

    $('#departmentList').on('click', 'a.edit', function () {
        ajax('depatment', { id: $(this).data('id') }, function (r) {
            var d = r.Result;
            $('#id').val(d.DepartmentID);
            $('#DepartmentName').val(d.DepartmentName);
            $('#searchablems2side__dx').val($.map(d.DepartmentUsers, function (u) { return u.UserKey; }));
            $('#departmentError').text('');
        });
        return false;
    }).on('click', 'a.delete', function () {
        if (confirm('Delete this department?')) {
            ajax('deletedepartment', { id: $(this).data('id') }, loadDepartments);
        }
        return false;
    });
});
