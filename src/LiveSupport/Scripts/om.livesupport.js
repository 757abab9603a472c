// Embed script: the snippet from Setting.aspx sets om_url and calls omlivesupport.open from the badge.
var omlivesupport = {
    open: function (location) {
        window.open(om_url + '/Default.aspx?from=' + encodeURIComponent(location), 'omlivesupport',
            'width=520,height=640,resizable=yes,scrollbars=yes');
    }
};
