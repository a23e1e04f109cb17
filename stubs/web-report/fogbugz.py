#!/usr/bin/env python3
"""Stand-in for a FogBugz server, with the pages PridaDex's HttpFogBugzSendReport uses.

Everything is default.asp: pre=preLogon logs in (sPerson, sPassword); pre=preSearch lists the cases
whose title or events hold searchFor (closed ones with bAlsoSearchClosedBugs=ON); pg=pgEditBug with
command=new, edit or resolve shows the case form, whose action carries the session's sActionToken;
pre=preSubmitBug (multipart) files, changes or resolves a case, adds the event text and the files
File1..nFileCount; pgx=EV shows a case. Users, projects (their categories are the areas) and cases
live in memory; /_state lists the cases as XML.

  python3 fogbugz.py --port 8083 --user dev:secret --project Demo:General,UI
"""
import urllib.parse
import common
from common import escape, hidden, select

CASES = []
LOGON = ('<form method="post" action="default.asp">%s<input type="text" name="sPerson">'
         '<input type="password" name="sPassword"></form>' % hidden('pre', 'preLogon'))


def error(text):
    return '<h1>Error</h1><p>%s</p>' % text


class FogBugz(common.Handler):
    title = 'FogBugz stand-in'

    def route(self, page):
        f = self.form
        if page != 'default.asp':
            return super().route(page)
        if f.get('pre') == 'preLogon':
            if f.get('sPerson') not in self.users or self.users[f['sPerson']] != f.get('sPassword'):
                return self.html('<h1>Log On</h1><p>Incorrect password or username</p>' + LOGON)
            self.session['user'] = f['sPerson']
            return self.redirect('default.asp')
        if 'user' not in self.session:
            return self.html('<h1>Log On</h1>' + LOGON)
        case = self.case(f.get('ixBug'))
        if f.get('pre') == 'preSearch':
            return self.search()
        if f.get('pre') == 'preSubmitBug':
            return self.submit(case)
        if f.get('command') in ('new', 'edit', 'resolve') and (case or f['command'] == 'new'):
            return self.edit(case, f['command'])
        if f.get('pgx') == 'EV' and case:
            return self.view(case)
        self.html('<h1>%s</h1><p>Welcome, %s.</p>' % (self.title, escape(self.session['user'])))

    def case(self, ix):
        return next((c for c in CASES if str(c['id']) == str(ix).strip()), None)

    def areas(self):
        return [(100 * i + j + 1, '%s: %s' % (p, a)) for i, (p, cats) in enumerate(self.projects) for j, a in enumerate(cats)]

    def search(self):
        text = self.form.get('searchFor', '').strip().lower()
        found = [c for c in CASES if (c['status'] == 'Active' or self.form.get('bAlsoSearchClosedBugs') == 'ON')
                 and text in '\n'.join([c['summary']] + c['events']).lower()]
        self.html('<h1>Search results</h1>\n<p><a href="default.asp?pre=preSearch&amp;searchFor=%s">Search again</a></p>\n'
                  '<table>%s</table>\n<p>%d cases</p>' % (urllib.parse.quote(text), ''.join(
                      '<tr><td><a href="default.asp?pgx=EV&amp;ixBug=%d">%d</a></td><td style="white-space: nowrap">%s</td>'
                      '<td>%s</td></tr>' % (c['id'], c['id'], c['status'], escape(c['summary'])) for c in found), len(found)))

    def edit(self, case, command):
        c = case or {'summary': '', 'project': self.projects[0][0], 'area': self.areas()[0][1],
                     'assigned': next(iter(self.users)), 'status': 'Active'}
        notes = '' if c['status'] == 'Active' else \
            '<p><a href="default.asp?pg=pgEditReleaseNotes&amp;ixBug=%d">Release notes</a></p>' % c['id']
        self.html('<h1>%s case</h1>\n<form method="post" enctype="multipart/form-data" '
                  'action="default.asp?pre=preSubmitBug&amp;sActionToken=%s">\n%s\n%s\n%s\n'
                  'Title: <input type="text" name="sTitle" value="%s">\nProject: %s\nArea: %s\nAssigned to: %s\n'
                  'Category: %s\n<textarea name="sEvent"></textarea>\n%s<input type="submit" name="OK" value="OK">\n</form>\n%s' % (
                      command.title(), self.session['token'], hidden('command', command), hidden('ixBug', case['id'] if case else 0),
                      hidden('sOriginalTitle', c['summary']) + hidden('ixDiscussTopic', 0),
                      escape(c['summary']), select('ixProject', [(i + 1, p) for i, (p, _) in enumerate(self.projects)],
                                                   [p for p, _ in self.projects].index(c['project']) + 1),
                      select('ixArea', self.areas(), dict((t, v) for v, t in self.areas())[c['area']]),
                      select('ixPersonAssignedTo', list(enumerate(self.users, 1)), list(self.users).index(c['assigned']) + 1),
                      select('ixCategory', [(1, 'Bug'), (2, 'Feature')], 1),
                      '<input type="file" name="File1">\n' if command == 'new' else '', notes))

    def submit(self, case):
        f = self.form
        if f.get('sActionToken') != self.session['token']:
            return self.html(error('The action token is not valid; reload the page.'))
        project = dict(enumerate((p for p, _ in self.projects), 1)).get(int(f.get('ixProject') or 0))
        area = dict(self.areas()).get(int(f.get('ixArea') or 0), '')
        person = dict(enumerate(self.users, 1)).get(int(f.get('ixPersonAssignedTo') or 0))
        if f.get('command') == 'new':
            if not f.get('sTitle', '').strip() or not project or not area.startswith(project + ': ') or not person:
                return self.html(error('A case needs a title, a project, an area of the project and a person.'))
            case = dict(id=len(CASES) + 1, summary=f['sTitle'], project=project, area=area, assigned=person,
                        status='Active', version=f.get('sVersion', ''), events=[], attachments=[])
            CASES.append(case)
        elif case is None or f.get('command') not in ('edit', 'resolve'):
            return self.html(error('No such case or command.'))
        elif f['command'] == 'resolve':
            case['status'] = 'Closed'
        else:
            case['summary'] = f.get('sTitle', '').strip() and f['sTitle'] or case['summary']
            if project and area.startswith(project + ': '):
                case['project'], case['area'] = project, area
            case['assigned'] = person or case['assigned']
        if f.get('sEvent', '').strip():
            case['events'].append(f['sEvent'])
        for i in range(1, int(f.get('nFileCount') or 0) + 1):
            if self.files.get('File%d' % i, ('',))[0]:
                case['attachments'].append(self.files['File%d' % i])
        self.view(case)

    def view(self, c):
        act = ('resolve' if c['status'] == 'Active' else 'reopen', c['id'])
        self.html('<h1>Case %d: %s</h1>\n<p>%s, %s, %s, %s</p>\n<p><a href="default.asp?command=%s&amp;ixBug=%d">%s</a></p>\n'
                  '%s\n<ul>%s</ul>' % (c['id'], escape(c['summary']), escape(c['project']), escape(c['area']),
                                       escape(c['assigned']), c['status'], act[0], act[1], act[0].title(),
                                       ''.join('<pre>%s</pre>' % escape(e) for e in c['events']),
                                       ''.join('<li>%s</li>' % escape(n) for n, _ in c['attachments'])))

    def state(self, root):
        for c in CASES:
            common.add_bug(root, c, ('id', 'project', 'area', 'assigned', 'status', 'summary', 'version'),
                           [('comment', 'events')], 'attachments')


if __name__ == '__main__':
    common.run(FogBugz, common.options(__doc__).parse_args())
